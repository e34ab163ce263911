Imports System.Linq

Public Class ControlTests
    ''' <summary>
    ''' Nodes hang under their parent's key; the search box highlights the matches and expands their
    ''' ancestors, and clearing the text removes the highlight.
    ''' </summary>
    <Fact>
    Public Sub FillsAndSearchesTree()
        Dim tree As MyNewTree = Host(New MyNewTree())
        tree.AddNode("fruit", "Fruit")
        tree.AddNode("apple", "Apple", "fruit")
        tree.AddNode("pear", "Pear", "fruit")
        tree.AddNode("veg", "Vegetables")
        tree.AddNode("pea", "Green pea", "veg")
        Assert.Equal("Fruit", tree.GetNode("pear").Parent.Text)

        Find(Of TextBox)(tree, "txtSearchNode").Text = "pea"
        Find(Of Button)(tree, "btnSearchNode").PerformClick()
        Dim gold() As String = (From k In {"fruit", "apple", "pear", "veg", "pea"} Where tree.GetNode(k).BackColor = Color.Gold Select k).ToArray()
        Assert.Equal({"pear", "pea"}, gold)
        Assert.True(tree.GetNode("fruit").IsExpanded)

        Find(Of Button)(tree, "btnSearchNode").PerformClick()
        Assert.Equal("", Find(Of TextBox)(tree, "txtSearchNode").Text)
        Assert.Equal(Color.Empty, tree.GetNode("pear").BackColor)
    End Sub

    ''' <summary>
    ''' 45 records at 20 a page make 3 pages; the links and the page box move between them and
    ''' report each page to the host.
    ''' </summary>
    <Fact>
    Public Sub PagesWithMyPage()
        Dim page As MyPage = Host(New MyPage(), 760, 31)
        Dim asked As New List(Of String)
        AddHandler page.PageIndexChanged, Sub(index, size) asked.Add(index & "/" & size)
        page.SetPageInfo(True, 20)
        page.ShowPageInfo("Orders", 20, 45, 1)
        Assert.Equal(3, page.PageCount)
        Assert.False(Find(Of LinkLabel)(page, "lblPrev").Enabled)

        Raise(Find(Of LinkLabel)(page, "lblNext"), "OnLinkClicked", New LinkLabelLinkClickedEventArgs(Nothing))
        Raise(Find(Of LinkLabel)(page, "lblLast"), "OnLinkClicked", New LinkLabelLinkClickedEventArgs(Nothing))
        Dim txtPage As TextBox = Find(Of TextBox)(page, "txtPage")
        txtPage.Text = "1"
        Raise(txtPage, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Assert.Equal({"2/20", "3/20", "1/20"}, asked.ToArray())
        Assert.Equal(1, page.CurrentPageIndex)
    End Sub

    ''' <summary>
    ''' Turning paging on reports the new size; a box that the host sets, or the user clears, is
    ''' reported once, and clearing the multi box leaves multi-select on.
    ''' </summary>
    <Fact>
    Public Sub ReportsEachPageBarChangeOnce()
        Dim page As MyPage = Host(New MyPage(), 760, 31)
        Dim asked As New List(Of String)
        AddHandler page.PageIndexChanged, Sub(index, size) asked.Add(index & "/" & size)
        AddHandler page.StatisticChanged, Sub(c) asked.Add("statistic " & c)
        AddHandler page.MultiChanged, Sub(c) asked.Add("multi " & c)
        page.SetPageInfo(False, 20)
        page.SetPageInfo(True, 50)
        page.StatisticSelect = True
        page.StatisticValue = True
        page.MultiSelect = True
        page.MultiValue = True
        Find(Of CheckBox)(page, "chkMulti").Checked = False
        Assert.Equal({"1/0", "1/50", "statistic True", "multi True", "multi False"}, asked.ToArray())
        Assert.True(page.MultiSelect)
    End Sub

    ''' <summary>
    ''' Text set before the box is shown is kept; typed text once it is shown brings up the clear
    ''' button.
    ''' </summary>
    <Fact>
    Public Sub ToolStripTextBoxShowsClearButton()
        Dim box As New MyToolStripTextBox()
        box.Text = "early"
        Dim bar As ToolStrip = Host(New ToolStrip(), 400, 30)
        bar.Items.Add(box)
        Application.DoEvents()
        Assert.Equal("early", box.Text)
        Dim btnClear As Button = Find(Of Button)(box.TextBox, "btnClear")
        box.Text = ""
        Application.DoEvents()
        box.Text = "typed"
        Dim until As Date = Date.Now.AddSeconds(10)
        While Not btnClear.Visible AndAlso Date.Now < until
            Application.DoEvents()
        End While
        Assert.True(btnClear.Visible)
    End Sub

    ''' <summary>
    ''' Typing in the search box marks every matching cell and the current match in its own colour;
    ''' the down button moves to the next match and the result line counts them.
    ''' </summary>
    <Fact>
    Public Sub SearchesGridWithSearchBox()
        Dim grd As New MyGrid()
        Dim box As New SearchBoxControl()
        Dim pnl As Panel = Host(New Panel(), 500, 330)
        pnl.Controls.Add(grd)
        pnl.Controls.Add(box)
        grd.SetBounds(0, 30, 500, 300)
        box.SetBounds(0, 0, 345, 25)
        box.Grid = grd
        grd.SetDataSource(People())

        Find(Of TextBox)(box, "txtContent").Text = "an"
        Dim nameCol As Integer = grd.Columns("Name").Index
        Assert.Equal(Color.Orange, grd.Rows(0).Cells(nameCol).Style.BackColor)
        Assert.Equal(Color.Yellow, grd.Rows(3).Cells(nameCol).Style.BackColor)
        Assert.Equal("第 [1] 条，共 [2] 条", Find(Of Label)(box, "lblResult").Text)

        Find(Of Button)(box, "btnDown").PerformClick()
        Assert.Equal(Color.Orange, grd.Rows(3).Cells(nameCol).Style.BackColor)
        Assert.Equal("第 [2] 条，共 [2] 条", Find(Of Label)(box, "lblResult").Text)

        ' Narrowing the text to one match starts again from the first.
        Find(Of TextBox)(box, "txtContent").Text = "ann"
        Assert.Equal(Color.Orange, grd.Rows(0).Cells(nameCol).Style.BackColor)
        Assert.Equal("第 [1] 条，共 [1] 条", Find(Of Label)(box, "lblResult").Text)

        Find(Of TextBox)(box, "txtContent").Text = "zz"
        Assert.Equal("没有找到相关记录", Find(Of Label)(box, "lblResult").Text)
        Assert.False(grd.Rows(0).Cells(nameCol).HasStyle AndAlso grd.Rows(0).Cells(nameCol).Style.BackColor = Color.Orange)
    End Sub
End Class
