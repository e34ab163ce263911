''' <summary>
''' Paging bar user control that keeps the current page, the page count and the record total. It
''' lays out its labels and check boxes from left to right and tells its host through events when
''' the user asks for another page or toggles an option. The host reports results back through
''' ShowPageInfo, which works out the page count and enables the navigation links. The navigation
''' links, the page text box and the by-page box all end in RefreshGrid, which raises
''' PageIndexChanged. The active page size comes from SetPageInfo while paging is on and is 0 while
''' it is off. Each optional box is shown or hidden through its *Select property, which calls
''' ReLayout so the later controls close the gap.
''' </summary>
Public Class MyPage
#Region " Private Const "

    ''' <summary>
    ''' Navigation actions that the four link labels pass to PageData.
    ''' </summary>
    Private Enum PageOpt
        PageFirst
        PagePrev
        PageNext
        PageLast
    End Enum

#End Region

#Region " Private Variable "

    ''' <summary>
    ''' Number of pages, starting at 1; ShowPageInfo never lets it drop below 1.
    ''' </summary>
    Private m_iPageCount As Integer
    ''' <summary>
    ''' One-based index of the page shown.
    ''' </summary>
    Private m_iCurrentPageIndex As Integer
    ''' <summary>
    ''' Record total from the last ShowPageInfo; 0 makes OnPageChanged ignore typed page numbers.
    ''' </summary>
    Private m_iRecordNum As Integer
    Private m_bMultiSelect As Boolean
    ''' <summary>
    ''' Set in txtPage_KeyDown and read in txtPage_KeyPress for the same keystroke, so the flag must
    ''' be reset at the start of each KeyDown.
    ''' </summary>
    Private m_bNonNumberEntered As Boolean = False

    Private m_bShowTitle As Boolean

    ''' <summary>
    ''' Page size in effect: m_iUserPageSize while paging by page, 0 when all records sit on one
    ''' page; this is the value sent with PageIndexChanged.
    ''' </summary>
    Private m_iPageSize As Integer
    ''' <summary>
    ''' Size handed in by SetPageInfo, kept so that paging can be switched back on without losing
    ''' it.
    ''' </summary>
    Private m_iUserPageSize As Integer
    Private m_bStatisticSelect As Boolean
    Private m_bPreviewSelect As Boolean
    Private m_bByPage As Boolean

#End Region

#Region " Event "

    Public Event StatisticChanged(ByVal [checked] As Boolean)
    Public Event PreviewChanged(ByVal [checked] As Boolean)
    Public Event MultiChanged(ByVal [checked] As Boolean)

    ''' <summary>
    ''' Raised only by RefreshGrid; a pageSize of 0 means paging is off.
    ''' </summary>
    Public Event PageIndexChanged(ByVal pageIndex As Integer, _
                                    ByVal pageSize As Integer)

    ''' <summary>
    ''' Raised when the filter box is clicked, together with the current page position.
    ''' </summary>
    Public Event PageFilterChecked(ByVal [checked] As Boolean, _
                                     ByVal pageIndex As Integer, _
                                     ByVal pageSize As Integer)


#End Region

#Region " Constructor "

    ''' <summary>
    ''' Starts on page 1 of 1 with no records; setting ByPage here shows the by-page box and runs a
    ''' first layout.
    ''' </summary>
    Public Sub New()

        Me.InitializeComponent()

        Me.m_iPageCount = 1
        Me.m_iCurrentPageIndex = 1
        Me.m_iRecordNum = 0

        Me.ShowTitle = True
        Me.ByPage = True
        ResourceControl.LoadResStrings(Me, False)

    End Sub

#End Region

#Region " Public Property "

    Public ReadOnly Property PageSize() As Integer

        Get

            Return Me.m_iPageSize

        End Get

    End Property

    Public Property CurrentPageIndex() As Integer

        Get

            Return Me.m_iCurrentPageIndex

        End Get

        Set(ByVal value As Integer)

            ' Values of zero or below are dropped; the setter only stores the index and neither
            ' refreshes the labels nor raises an event.
            If value <= 0 Then

                Return

            End If

            Me.m_iCurrentPageIndex = value

        End Set

    End Property

    Public ReadOnly Property PageCount() As Integer

        Get

            Return Me.m_iPageCount

        End Get

    End Property

    Public Property ShowTitle() As Boolean

        Get

            Return Me.m_bShowTitle

        End Get

        Set(ByVal value As Boolean)

            Me.m_bShowTitle = value
            ' The setter does not lay out again; ReLayout reads m_bShowTitle on its next run and
            ' then starts Label1 at a left of 3.
            Me.lblName.Visible = value
            Me.lblPoint.Visible = value

        End Set

    End Property

    Public Property ByPage() As Boolean

        Get

            Return m_bByPage

        End Get

        Set(ByVal value As Boolean)

            Me.m_bByPage = value

            ' Unchecking a checked box fires chkByPage_CheckedChanged, which sets the page size to
            ' 0 and raises PageIndexChanged.
            If Not value Then

                Me.chkByPage.Checked = False

            End If

            Me.chkByPage.Visible = value
            Me.ReLayout()

        End Set

    End Property

    Public Property MultiSelect() As Boolean

        Get

            Return Me.m_bMultiSelect

        End Get

        Set(ByVal value As Boolean)

            ' An unchanged value returns early, so no layout pass runs.
            If Me.m_bMultiSelect = value Then

                Return

            End If

            Me.m_bMultiSelect = value

            ' The box is still visible while it is unchecked here, so chkMulti_CheckedChanged
            ' raises MultiChanged(False) before the box is hidden.
            If Not value Then

                Me.chkMulti.Checked = False

            End If

            Me.chkMulti.Visible = value
            Me.ReLayout()

        End Set

    End Property

    Public Property MultiValue() As Boolean

        Get

            ' Reads False whenever the option is off, whatever the box holds.
            If Not Me.m_bMultiSelect Then

                Return False

            End If

            Return Me.chkMulti.Checked

        End Get

        Set(ByVal value As Boolean)

            If Not Me.m_bMultiSelect Then

                Return

            End If

            If Me.chkMulti.Checked = value Then

                Return

            End If

            ' While the box is visible, chkMulti_CheckedChanged raises MultiChanged itself. When
            ' it is hidden that handler returns early and the line below raises it instead, so the
            ' event fires once either way.
            Me.chkMulti.Checked = value

            If Not Me.chkMulti.Visible Then RaiseEvent MultiChanged(value)

        End Set

    End Property

    Public Property StatisticSelect() As Boolean

        Get

            Return Me.m_bStatisticSelect

        End Get

        Set(ByVal value As Boolean)

            ' Same pattern as MultiSelect: unchecking while the box is still visible lets
            ' chkStatistic_CheckedChanged report the change before the box is hidden.
            If Me.m_bStatisticSelect = value Then

                Return

            End If

            Me.m_bStatisticSelect = value

            If Not value Then

                Me.chkStatistic.Checked = False

            End If

            Me.chkStatistic.Visible = value
            Me.ReLayout()

        End Set

    End Property

    Public Property StatisticValue() As Boolean

        Get

            If Not Me.m_bStatisticSelect Then

                Return False

            End If

            Return Me.chkStatistic.Checked

        End Get

        Set(ByVal value As Boolean)

            If Not Me.m_bStatisticSelect Then

                Return

            End If

            If Me.chkStatistic.Checked = value Then

                Return

            End If

            ' The event comes from chkStatistic_CheckedChanged while the box is visible and from
            ' the line below while it is hidden.
            Me.chkStatistic.Checked = value

            If Not Me.chkStatistic.Visible Then RaiseEvent StatisticChanged(value)

        End Set

    End Property

    Public Property PreviewSelect() As Boolean

        Get

            Return Me.m_bPreviewSelect

        End Get

        Set(ByVal value As Boolean)

            ' Same pattern as MultiSelect and StatisticSelect, driven through
            ' chkPreview_CheckedChanged.
            If Me.m_bPreviewSelect = value Then

                Return

            End If

            Me.m_bPreviewSelect = value

            If Not value Then

                Me.chkPreview.Checked = False

            End If

            Me.chkPreview.Visible = value
            Me.ReLayout()

        End Set

    End Property

    Public Property PreviewChecked() As Boolean

        Get

            If Not Me.m_bPreviewSelect Then

                Return False

            End If

            Return Me.chkPreview.Checked

        End Get

        Set(ByVal value As Boolean)

            If Not Me.m_bPreviewSelect Then

                Return

            End If

            If Me.chkPreview.Checked = value Then

                Return

            End If

            ' The event comes from chkPreview_CheckedChanged while the box is visible and from the
            ' line below while it is hidden.
            Me.chkPreview.Checked = value

            If Not Me.chkPreview.Visible Then RaiseEvent PreviewChanged(value)

        End Set

    End Property

    Public Property ShowFilter() As Boolean

        Get

            ' Control.Visible also reads False while a parent is hidden, so this can read False
            ' after being set True.
            Return Me.chkFilter.Visible

        End Get

        Set(ByVal value As Boolean)

            Me.chkFilter.Visible = value

            Me.ReLayout()

        End Set

    End Property

    Public Property FilterChecked() As Boolean

        Get

            Return Me.chkFilter.Checked

        End Get

        Set(ByVal value As Boolean)

            ' Setting Checked does not raise Click, so chkFilter_Click raises no PageFilterChecked
            ' from here.
            Me.chkFilter.Checked = value

        End Set

    End Property

#End Region

#Region " Public Function "

    Public Sub Init()

        ' Resets the display to zero records on page 1 with an empty title.
        Me.ShowPageInfo("", Me.m_iPageSize, 0, 1)

    End Sub

#End Region

#Region " Private Function "

    Private Sub MyPage_SizeChanged(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) Handles Me.SizeChanged

        ' Pins the height at 31 pixels and leaves the width free. Setting Size raises SizeChanged
        ' again, but the second pass finds height 31 and stops.
        Dim size As System.Drawing.Size = Me.Size

        If size.Height <> 31 Then

            size.Height = 31
            Me.Size = size

        End If

    End Sub

    Public Sub SetPageInfo(ByVal byPage As Boolean, ByVal pageSize As Integer)

        ' Stored before Checked is set, because a change of Checked runs chkByPage_CheckedChanged,
        ' which reads this size through SetPageSize.
        Me.m_iUserPageSize = pageSize
        Me.chkByPage.Checked = byPage

        ' Applies the size even when Checked did not change and so no handler ran.
        Me.SetPageSize(byPage)

    End Sub

    Private Sub SetPageSize(ByVal byPage As Boolean)

        If byPage Then

            Me.m_iPageSize = Me.m_iUserPageSize

        Else

            Me.m_iPageSize = 0

        End If

    End Sub

    Private Sub PageData(ByVal index As PageOpt)

        ' No bounds check here; ShowPageInfo disables the links that would move before page 1 or
        ' past PageCount.
        Select Case index

            Case PageOpt.PageFirst

                Me.m_iCurrentPageIndex = 1

            Case PageOpt.PagePrev

                Me.m_iCurrentPageIndex -= 1

            Case PageOpt.PageNext

                Me.m_iCurrentPageIndex += 1

            Case PageOpt.PageLast

                Me.m_iCurrentPageIndex = Me.m_iPageCount

        End Select

        Me.RefreshGrid()

    End Sub

    Private Sub RefreshGrid()

        ' RaiseEvent runs the handlers synchronously, so the wait cursor covers their whole run.
        Me.UseWaitCursor = True
        Me.Cursor = Cursors.WaitCursor

        RaiseEvent PageIndexChanged(Me.m_iCurrentPageIndex, Me.m_iPageSize)

        Me.Cursor = Cursors.Default
        Me.UseWaitCursor = False

    End Sub

    Public Sub ShowPageInfo(ByVal tabName As String, _
                            ByVal pageSize As Integer, _
                            ByVal recordNum As Integer, _
                            ByVal pageIndex As Integer)

        Me.m_iRecordNum = recordNum
        Me.m_iCurrentPageIndex = pageIndex

        Dim pagesize_temp As Integer = Me.m_iPageSize

        ' A page size of 0 means paging is off, so everything is one page and the requested index
        ' is replaced by 1.
        If pagesize_temp = 0 Then

            Me.m_iCurrentPageIndex = 1
            Me.m_iPageCount = 1

        Else

            ' Ceiling division: 45 records at 20 per page gives 45 \ 20 = 2, and the remainder of
            ' 5 adds one, so 3 pages. 0 records gives 0, which is raised to 1 below.
            Me.m_iPageCount = Me.m_iRecordNum \ pagesize_temp

            If (Me.m_iRecordNum Mod pagesize_temp) > 0 Then

                Me.m_iPageCount += 1

            End If

            If Me.m_iPageCount < 1 Then

                Me.m_iPageCount = 1

            End If

            ' A requested page past the end is clamped, so asking for page 5 of 3 shows page 3.
            If Me.m_iCurrentPageIndex > Me.m_iPageCount Then

                Me.m_iCurrentPageIndex = Me.m_iPageCount

            End If

        End If

        ' Integers are assigned to Text through implicit conversion to String.
        Me.lblRecNum.Text = Me.m_iRecordNum
        Me.lblPageNum.Text = Me.CurrentPageIndex & "/" & Me.m_iPageCount
        Me.txtPage.Text = Me.m_iCurrentPageIndex
        ' With a single page there is nothing to type, so the box is disabled.
        Me.txtPage.Enabled = Me.m_iPageCount > 1
        Me.lblName.Text = tabName

        ' On page 1 of 3 only Next and Last are enabled; on page 3 of 3 only First and Prev are.
        Me.lblFirst.Enabled = Me.m_iCurrentPageIndex > 1
        Me.lblPrev.Enabled = Me.m_iCurrentPageIndex > 1
        Me.lblNext.Enabled = Me.m_iCurrentPageIndex < Me.m_iPageCount
        Me.lblLast.Enabled = Me.m_iCurrentPageIndex < Me.m_iPageCount

        Me.ReLayout()

    End Sub

    Private Sub ReLayout()

        ' Layout is suspended on both containers so that the chain of Left changes is applied in
        ' one pass.
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()

        ' The text box takes the width of the "current/count" label.
        Me.txtPage.Width = Me.lblPageNum.Width

        If Me.m_bShowTitle Then

            ' Each control is placed 5 pixels after the previous one ends, except Label1, which
            ' starts 5 pixels before lblPoint ends.
            Me.lblPoint.Left = Me.lblName.Left + Me.lblName.Width + 5
            Me.Label1.Left = Me.lblPoint.Left + Me.lblPoint.Width - 5

        Else

            Me.Label1.Left = 3

        End If

        Me.lblRecNum.Left = Me.Label1.Left + Me.Label1.Width + 5
        Me.Label3.Left = Me.lblRecNum.Left + Me.lblRecNum.Width + 5
        Me.lblFirst.Left = Me.Label3.Left + Me.Label3.Width + 5
        Me.lblPrev.Left = Me.lblFirst.Left + Me.lblFirst.Width + 5
        Me.lblNext.Left = Me.lblPrev.Left + Me.lblPrev.Width + 5
        Me.lblLast.Left = Me.lblNext.Left + Me.lblNext.Width + 5
        Me.Label2.Left = Me.lblLast.Left + Me.lblLast.Width + 5
        Me.lblPageNum.Left = Me.Label2.Left + Me.Label2.Width + 5
        Me.Label4.Left = Me.lblPageNum.Left + Me.lblPageNum.Width + 5
        Me.txtPage.Left = Me.Label4.Left + Me.Label4.Width + 5
        Me.Label5.Left = Me.txtPage.Left + Me.txtPage.Width + 5
        Me.chkByPage.Left = Me.Label5.Left + Me.Label5.Width + 5
        Me.chkMulti.Left = Me.chkByPage.Left + Me.chkByPage.Width + 5
        ' A hidden chkMulti takes no space, so chkStatistic takes its place.
        Me.chkStatistic.Left = Me.chkMulti.Left + CInt(IIf(Me.chkMulti.Visible, Me.chkMulti.Width + 5, 0))

        ' Preview follows the last visible box among chkByPage, chkMulti and chkStatistic.
        If Not Me.chkMulti.Visible AndAlso Not Me.chkStatistic.Visible Then

            Me.chkPreview.Left = Me.chkByPage.Left + Me.chkByPage.Width + 5

        ElseIf Not Me.chkStatistic.Visible Then

            Me.chkPreview.Left = Me.chkMulti.Left + Me.chkMulti.Width + 5

        Else

            Me.chkPreview.Left = Me.chkStatistic.Left + Me.chkStatistic.Width + 5

        End If

        ' Adds width plus 5 for each visible box among multi, statistic and preview; with all
        ' three hidden, the filter box sits 5 pixels after chkByPage.
        Me.chkFilter.Left = Me.chkByPage.Left + Me.chkByPage.Width + 5 + _
                            CInt(IIf(Me.chkMulti.Visible, Me.chkMulti.Width + 5, 0)) + _
                            CInt(IIf(Me.chkStatistic.Visible, Me.chkStatistic.Width + 5, 0)) + _
                            CInt(IIf(Me.chkPreview.Visible, Me.chkPreview.Width + 5, 0))

        ' The group box is resumed and laid out before the control itself.
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

#End Region

#Region " PageInfo Control Event "

    Private Sub txtPage_KeyDown(ByVal sender As System.Object, _
                                 ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPage.KeyDown

        Me.m_bNonNumberEntered = False
        ' Determine whether the keystroke is a number from the top of the keyboard.

        If e.KeyCode = Windows.Forms.Keys.Enter Or e.KeyCode = Windows.Forms.Keys.Return Then

            ' Enter commits the typed page at once; returning here leaves the flag cleared.
            Me.OnPageChanged()

            Return

        End If


        ' Top-row digits, keypad digits and Backspace are let through.
        If (e.KeyCode < Windows.Forms.Keys.D0 OrElse e.KeyCode > Windows.Forms.Keys.D9) _
            AndAlso (e.KeyCode < Windows.Forms.Keys.NumPad0 OrElse e.KeyCode > Windows.Forms.Keys.NumPad9) Then

            ' Determine whether the keystroke is a backspace.
            If e.KeyCode <> Windows.Forms.Keys.Back Then

                ' A key other than 0-9 or backspace was pressed, so set the flag to "true."
                Me.m_bNonNumberEntered = True

            End If

        End If

    End Sub

    Private Sub txtPage_KeyPress(ByVal sender As System.Object, _
                                  ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPage.KeyPress

        ' Check for the flag being set in the KeyDown event.
        If Me.m_bNonNumberEntered Then

            ' Stop the character from being entered into the control.
            e.Handled = True

        End If

    End Sub

    Private Sub txtPage_LostFocus(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) Handles txtPage.LostFocus

        ' Leaving the box also commits the typed page. After Enter the index already matches, so
        ' OnPageChanged returns without a second refresh.
        Me.OnPageChanged()

    End Sub

    Private Sub chkMulti_CheckedChanged(ByVal sender As System.Object, _
                                        ByVal e As System.EventArgs) Handles chkMulti.CheckedChanged

        ' While the box is hidden, MultiValue raises the event itself, so this handler stays quiet
        ' to avoid a second event.
        If Not Me.chkMulti.Visible Then

            Return

        End If

        ' Checking the box also turns m_bMultiSelect on.
        If Me.chkMulti.Checked Then Me.m_bMultiSelect = True
        RaiseEvent MultiChanged(Me.chkMulti.Checked)
        Me.ReLayout()

    End Sub

    Private Sub OnPageChanged()

        ' With no records, any typed value is replaced by the current index and no event fires.
        If Me.m_iRecordNum = 0 Then

            Me.txtPage.Text = Me.m_iCurrentPageIndex

            Return

        End If


        ' Non-numeric text is restored. Out-of-range numbers are clamped, so typing 9 with 3 pages
        ' goes to page 3 and typing 0 goes to page 1.
        If Not IsNumeric(Me.txtPage.Text) Then

            Me.txtPage.Text = Me.m_iCurrentPageIndex.ToString()
            Return

        ElseIf CInt(Me.txtPage.Text) > Me.m_iPageCount Then

            Me.txtPage.Text = Me.m_iPageCount.ToString()

        ElseIf CInt(Me.txtPage.Text) < 1 Then

            Me.txtPage.Text = 1

        End If

        ' The same page raises nothing, which keeps a LostFocus after Enter from refreshing twice.
        If CInt(Me.txtPage.Text) = Me.m_iCurrentPageIndex Then

            Return

        End If

        Me.m_iCurrentPageIndex = CInt(Me.txtPage.Text)

        Me.RefreshGrid()

    End Sub

    Private Sub lblFirst_LinkClicked(ByVal sender As System.Object, _
                                        ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblFirst.LinkClicked

        Me.PageData(PageOpt.PageFirst)

    End Sub

    Private Sub lblPrev_LinkClicked(ByVal sender As System.Object, _
                                        ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblPrev.LinkClicked

        Me.PageData(PageOpt.PagePrev)

    End Sub

    Private Sub lblNext_LinkClicked(ByVal sender As System.Object, _
                                        ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblNext.LinkClicked

        Me.PageData(PageOpt.PageNext)

    End Sub

    Private Sub lblLast_LinkClicked(ByVal sender As System.Object, _
                                        ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblLast.LinkClicked

        Me.PageData(PageOpt.PageLast)

    End Sub

    Private Sub chkByPage_CheckedChanged(ByVal sender As System.Object, _
                                            ByVal e As System.EventArgs) Handles chkByPage.CheckedChanged

        ' Toggling paging changes the page size, so the view restarts at page 1.
        Me.m_iCurrentPageIndex = 1
        Me.SetPageSize(Me.chkByPage.Checked)
        Me.RefreshGrid()

    End Sub

    Private Sub chkStatistic_CheckedChanged(ByVal sender As System.Object, _
                                            ByVal e As System.EventArgs) Handles chkStatistic.CheckedChanged

        ' While the box is hidden, StatisticValue raises the event itself.
        If Not Me.chkStatistic.Visible Then

            Return

        End If

        RaiseEvent StatisticChanged(Me.chkStatistic.Checked)

    End Sub

    Private Sub chkPreview_CheckedChanged(ByVal sender As System.Object, _
                                            ByVal e As System.EventArgs) Handles chkPreview.CheckedChanged

        ' While the box is hidden, PreviewChecked raises the event itself.
        If Not Me.chkPreview.Visible Then

            Return

        End If

        RaiseEvent PreviewChanged(Me.chkPreview.Checked)

    End Sub

    Private Sub chkFilter_Click(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) Handles chkFilter.Click

        ' Click rather than CheckedChanged, so only a user click raises PageFilterChecked.
        If Not Me.chkFilter.Visible Then

            Return

        End If

        RaiseEvent PageFilterChecked(Me.chkFilter.Checked, Me.m_iCurrentPageIndex, Me.m_iPageSize)

    End Sub

#End Region

End Class
