Imports System.Linq

Public Class MyGridTests
    <Fact>
    Public Sub FillsFromDataSource()
        Dim grd As MyGrid = Host(New MyGrid() With {.FilteringEnabled = True})
        grd.SetDataSource(People(), "", "Age", SortOrder.Ascending)
        Assert.Equal(4, grd.RowCount)
        Assert.Equal("Bob", grd.Text(1, "Name"))
        Assert.Equal("25", grd.Text(1, 2))
        Assert.Equal("Age", grd.SortName)
        ' The added filler field soaks up the width and gets no filter button.
        Assert.Equal("_Blank", grd.Columns(grd.ColumnCount - 1).Name)
        Assert.IsType(Of DataGridViewAutoFilterColumnHeaderCell)(grd.Columns("Name").HeaderCell)
        Assert.IsNotType(Of DataGridViewAutoFilterColumnHeaderCell)(grd.Columns("_Blank").HeaderCell)
    End Sub

    ''' <summary>
    ''' A table with a Boolean field binds with its hidden field hidden, and binds again to refresh;
    ''' a plain table set as DataSource binds with filtering on, and Alt+Down on an empty grid is
    ''' ignored.
    ''' </summary>
    <Fact>
    Public Sub RebindsTableWithCheckField()
        Dim dt As DataTable = People()
        dt.Columns.Add("Active", GetType(Boolean)).SetOrdinal(0)
        Dim grd As MyGrid = Host(New MyGrid())
        For i As Integer = 1 To 2
            grd.SetDataSource(dt, "3", "Name", SortOrder.Descending)
            Assert.Equal(4, grd.RowCount)
            Assert.False(grd.Columns("Age").Visible)
            Assert.Equal("Name", grd.SortName)
        Next

        grd = Host(New MyGrid() With {.FilteringEnabled = True})
        Raise(grd, "OnKeyDown", New KeyEventArgs(Keys.Alt Or Keys.Down))
        grd.DataSource = People()
        Assert.Equal(4, grd.RowCount)
    End Sub

    ''' <summary>
    ''' A field's spreadsheet custom format picks its section by sign: the text and the colour come
    ''' from that section.
    ''' </summary>
    <Fact>
    Public Sub FormatsFieldsByCustomFormat()
        Dim dt As New DataTable()
        dt.Columns.Add("Amount", GetType(Double))
        dt.Columns.Add("Note", GetType(String))
        dt.Rows.Add(30, "a")
        dt.Rows.Add(-5, "b")
        Dim formats As New Hashtable()
        formats("Amount") = "<root><numeral class='5' digits='0' thousand='0' negative='1' dataType='1' timeType='1' customType='[红色]0.00;[蓝色]-0.00' />" &
            "<align level='3' /><font font='1' color='0' /><fill bgcolor='-1' /></root>"
        formats("Note") = "<root><numeral class='1' digits='0' thousand='0' negative='1' dataType='1' timeType='1' customType='' />" &
            "<align level='1' /><font font='1' color='0' /><fill bgcolor='-1' /></root>"
        Dim grd As MyGrid = Host(New MyGrid())
        grd.SetDataSource(dt, dataFormat:=formats)
        Assert.Equal("30.00", grd.FormattedValue(0, "Amount"))
        Assert.Equal(Color.Red, grd.Rows(0).Cells("Amount").Style.ForeColor)
        Assert.Equal("-5.00", grd.FormattedValue(1, "Amount"))
        Assert.Equal(Color.Blue, grd.Rows(1).Cells("Amount").Style.ForeColor)
        ' A field formatted after it keeps its own font colour.
        Assert.Equal("b", grd.FormattedValue(1, "Note"))
        Assert.Equal(Color.FromArgb(0), grd.Rows(1).Cells("Note").Style.ForeColor)
    End Sub

    <Fact>
    Public Sub EditsCellOfEachStyle()
        Dim grd As MyGrid = Host(New MyGrid())
        Dim colText As Integer = grd.AddCol("Text", 80, MyGrid.CESEnum_GridColEditStyle.eStyleText)
        Dim colChk As Integer = grd.AddCol("Chk", 40, MyGrid.CESEnum_GridColEditStyle.eStyleCheckBox, showCheckBox:=False)
        Dim colDate As Integer = grd.AddCol("Date", 90, MyGrid.CESEnum_GridColEditStyle.eStylePopDate, MyGrid.CESEnum_GridColDataType.eColIsDate)
        Dim colPop As Integer = grd.AddCol("Pop", 90, MyGrid.CESEnum_GridColEditStyle.eStylePopup)
        grd.Rows.Add(1)
        grd.Value(0, colDate) = New Date(2024, 1, 5)
        AddHandler grd.popup, Sub(sender, e) grd.Text(e.RowIndex, e.ColumnIndex) = "from popup"

        Edit(grd, colText, Sub(ctl) ctl.Text = "typed")
        Assert.Equal("typed", grd.Text(0, colText))

        grd.CurrentCell = grd.Rows(0).Cells(grd.ColumnIndex(colChk))
        Raise(grd, "OnKeyDown", New KeyEventArgs(Keys.Space))
        Raise(grd, "OnKeyUp", New KeyEventArgs(Keys.Space))
        grd.EndEdit()
        Assert.True(grd.CheckedCell(0, colChk))

        Edit(grd, colDate, Sub(ctl) CType(ctl, DataGridViewCalendarEditingControl).Value = New Date(2024, 2, 10))
        Assert.Equal(New Date(2024, 2, 10), CDate(grd.Value(0, colDate)))

        Edit(grd, colPop, Sub(ctl) Find(Of Button)(ctl, "btnPop").PerformClick())
        Assert.Equal("from popup", grd.Text(0, colPop))
    End Sub

    ''' <summary>
    ''' A date cell with no value opens its picker on today's date and takes the date picked.
    ''' </summary>
    <Fact>
    Public Sub EditsEmptyDateCell()
        Dim grd As MyGrid = Host(New MyGrid())
        Dim colDate As Integer = grd.AddCol("Date", 90, MyGrid.CESEnum_GridColEditStyle.eStylePopDate, MyGrid.CESEnum_GridColDataType.eColIsDate)
        grd.Rows.Add(1)
        Edit(grd, colDate, Sub(ctl)
                               Assert.Equal(Date.Today, CType(ctl, DataGridViewCalendarEditingControl).Value.Date)
                               CType(ctl, DataGridViewCalendarEditingControl).Value = New Date(2024, 3, 1)
                           End Sub)
        Assert.Equal(New Date(2024, 3, 1), CDate(grd.Value(0, colDate)))
    End Sub

    Private Shared Sub Edit(grd As MyGrid, col As Integer, change As Action(Of Control))
        grd.CurrentCell = grd.Rows(0).Cells(grd.ColumnIndex(col))
        If Not grd.IsCurrentCellInEditMode Then grd.BeginEdit(True)
        Assert.True(grd.IsCurrentCellInEditMode)
        change(grd.EditingControl)
        grd.NotifyCurrentCellDirty(True)
        Assert.True(grd.EndEdit())
    End Sub

    <Fact>
    Public Sub SortsAndFilters()
        Dim grd As MyGrid = Host(New MyGrid() With {.FilteringEnabled = True})
        grd.SetDataSource(People())
        grd.Sort("Age", SortOrder.Descending)
        Assert.Equal("Cid", grd.Text(0, "Name"))
        grd.SetFilter("Age = 25")
        Assert.Equal(2, grd.RowCount)
        grd.SetFilter("")

        ' The Name header's drop-down lists the values; picking one filters the rows.
        Pick(grd, "Name", "Bob")
        Assert.Equal(1, grd.RowCount)
        Assert.Equal("Bob", grd.Text(0, "Name"))
        Pick(grd, "Name", "(全部)")
        Assert.Equal(4, grd.RowCount)
    End Sub

    ''' <summary>
    ''' (自定义...) opens the custom filter dialog; a timer fills in "Age > 26" and presses OK.
    ''' </summary>
    <Fact>
    Public Sub CustomFilterFromHeader()
        Dim grd As MyGrid = Host(New MyGrid() With {.FilteringEnabled = True})
        grd.SetDataSource(People())
        AnswerModal(Sub(f)
                        Find(Of MyCbo)(f, "cboOp").ItemData = frm_CustomFilter.CESEnum_CustomFilterOp.eOpGT
                        Find(Of TextBox)(f, "txtFilter").Text = "26"
                        Find(Of Button)(f, "btnOk").PerformClick()
                    End Sub)
        Pick(grd, "Age", "(自定义...)")
        Assert.Equal("([Age] > '26')", CType(grd.DataSource, BindingSource).Filter)
        Assert.Equal(2, grd.RowCount)
    End Sub

    ''' <summary>
    ''' Clicks the filter button at the right of the column's header, then chooses from its list.
    ''' </summary>
    Private Shared Sub Pick(grd As MyGrid, column As String, item As String)
        grd.Refresh()
        Dim rc As Rectangle = grd.GetCellDisplayRectangle(grd.Columns(column).Index, -1, False)
        Click(grd, rc.Right - 10, rc.Y + rc.Height \ 2)
        Dim lst As ListBox = grd.Controls.OfType(Of ListBox)().Single()
        lst.SelectedItem = item
        Raise(lst, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    End Sub

    <Fact>
    Public Sub PicksFromDropDown()
        Dim grd As MyGrid = Host(New MyGrid())
        Dim col As Integer = grd.AddCol("Sex", 80, MyGrid.CESEnum_GridColEditStyle.eStyleDropDown)
        Dim items(1, 1) As Object
        items(0, 0) = "M" : items(1, 0) = "Male"
        items(0, 1) = "F" : items(1, 1) = "Female"
        grd.SetDropDown(col, items)
        grd.Rows.Add(1)
        Dim picked As String = ""
        AddHandler grd.SelectedIndexChanged, Sub(r, c, itemData, text) picked = r & "," & c & "," & CStr(itemData) & "," & text
        Edit(grd, col, Sub(ctl) CType(ctl, ComboBox).SelectedIndex = 1)
        Assert.Equal("0," & col & ",F,Female", picked)
        Assert.Equal("Female", grd.FormattedValue(0, col))
    End Sub

    <Fact>
    Public Sub HeaderCheckBoxTicksAllRows()
        Dim grd As MyGrid = Host(New MyGrid())
        grd.AddCol("Name", 80, MyGrid.CESEnum_GridColEditStyle.eStyleText)
        grd.ChkMultiSelect = True
        grd.Rows.Add(3)
        Dim changed As String = Nothing
        AddHandler grd.CheckBoxHeaderClicked, Sub(sender, e) changed = e.ChangedRows
        grd.Refresh()
        Dim rc As Rectangle = grd.GetCellDisplayRectangle(0, -1, False)
        Click(grd, rc.X + rc.Width \ 2, rc.Y + rc.Height \ 2)
        Assert.Equal("0,1,2", changed)
        Assert.Equal(3, grd.CheckedRowsCount)
        Assert.Equal(Color.Moccasin, grd.Rows(2).DefaultCellStyle.BackColor)
    End Sub
End Class
