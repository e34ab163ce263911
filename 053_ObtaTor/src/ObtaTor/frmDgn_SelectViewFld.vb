' Lets the user tick table fields in a modal dialog and returns them as a comma-separated list of
' expression strings. ShowAndReturn stores the table list and the required data type, then shows
' the form. Load builds a table tree, asks cExpressionWrapper for each table's field options as
' XML, and fills the grid with one row per option. The tree filters grid rows by table, and OK
' checks every ticked expression against the required type before closing. Option Compare Text
' makes the string equality tests here case-insensitive, including the tree filter.
Option Compare Text

Namespace ObtaTor
Public Class frmDgn_SelectViewFld
    Inherits BaseDialogForm

    ''' <summary>
    ''' Comma-separated table names. They drive the tree nodes and setDts, and each entry gets its
    ''' own GetOptions_DT call.
    ''' </summary>
    Private sourceTables As String = ""
    Private expWrapper As New cExpressionWrapper

    ''' <summary>
    ''' Built by OkButton_Click and handed back by ShowAndReturn. It stays empty on Cancel or when
    ''' verification fails.
    ''' </summary>
    Private resultFlds As String = ""
    Private typeRequired As Enum_ExpDataType

    Public Event AfterGridLoad(grid As Ocx11.MyGrid)
    ''' <summary>
    ''' Passed as the column argument to Grid.Text. The order follows the three columns added in
    ''' getColumns.
    ''' </summary>
    Private Enum ViewItemKind
        Table = 1
        Field = 2
        Exp = 3
    End Enum
    ''' <summary>
    ''' Blocks until the form closes. Settings are saved and fields is set in every case, so Cancel
    ''' yields an empty string together with DialogResult.Cancel.
    ''' </summary>
    Public Function ShowAndReturn(ByVal sourceTables As String, typeRequried As Enum_ExpDataType, ByRef fields As String) As DialogResult
        Me.sourceTables = sourceTables
        Me.typeRequired = typeRequried
        Me.ShowDialog()
        SettingXmlHelper.SaveFormSettingsXml(Me, "", 0)
        fields = Me.resultFlds
        Return Me.DialogResult
    End Function
    Private Sub frmDgn_SelectViewFld_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            SettingXmlHelper.LoadFormSettingsXml(Me, "", 0)
            ' loadTv selects the root before any rows exist, so tv_AfterSelect exits early and all
            ' rows start visible.
            loadTv()
            getColumns()
            expWrapper.Conn(AppState.ConnState)
            If Not String.IsNullOrEmpty(sourceTables) Then
                expWrapper.setDts(sourceTables)
            End If
            ' Turns off the system and input variable options before any option lists are
            ' requested.
            Dim expOptionExists As New CESType_ExpOptionExists
            expOptionExists.hasDT_SysVar_Rep = False
            expOptionExists.hasInputVar = False
            expOptionExists.hasSysVar_Rep = False
            expOptionExists.hasSysVar_User = False
            expOptionExists.hasDT_SysVar_Rep = False

            expWrapper.expOptionExists = expOptionExists
            If expWrapper.ErrNumber <> 0 Then
                Throw New Exception(expWrapper.ErrDescription)
            End If

            Dim xml = New Xml.XmlDocument()
            Dim optionsNode As System.Xml.XmlElement = Nothing

            optionsNode = xml.CreateElement("options")
            If Not String.IsNullOrEmpty(sourceTables) Then
                Dim ret As String = ""
                Dim myTables = sourceTables.Split(","c)
                For i = 0 To myTables.Length - 1
                    ret = expWrapper.GetOptions_DT(myTables(i))
                    If String.IsNullOrEmpty(ret) Then
                        Throw New Exception(expWrapper.ErrDescription)
                    End If
                    ' LoadXml replaces the document's content on each pass. Its root is then moved
                    ' under optionsNode, which the same XmlDocument created, so the append is
                    ' allowed.
                    xml.LoadXml(ret)
                    If xml.DocumentElement IsNot Nothing Then
                        optionsNode.AppendChild(xml.DocumentElement)
                    End If
                Next
            End If
            '获取所有的分类
            Dim typeNodes As Xml.XmlNodeList
            typeNodes = optionsNode.SelectNodes("//type")
            For Each typeNode As Xml.XmlElement In typeNodes
                For Each node As Xml.XmlElement In typeNode.ChildNodes
                    Grid.RowCount += 1
                    ' A syntax such as A.Name gives the row {A, Name, A.Name}. The table part must
                    ' match a tree node's text for that node's filter to show the row.
                    Dim myTables As String() = node.GetAttribute("syntax").Split("."c)
                    Grid.SetRow(Grid.RowCount - 1, New Object() {myTables(0), myTables(1), node.GetAttribute("syntax")})
                Next
            Next


            Grid.ChkMultiSelect = True
            RaiseEvent AfterGridLoad(Grid)
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, "", True, 0)
        End Try
    End Sub

    Private Sub getColumns()
        Grid.AddCol(Localizer.LoadResString("27231", "数据表"), "100", Ocx11.MyGrid.CESEnum_GridColEditStyle.Normal, Ocx11.MyGrid.CESEnum_GridColDataType.TVarChar, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal, False, 0)
        Grid.AddCol(Localizer.LoadResString("35902", "字段"), "200", Ocx11.MyGrid.CESEnum_GridColEditStyle.Normal, Ocx11.MyGrid.CESEnum_GridColDataType.TVarChar, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal, False, 0)
        ' Width 0 keeps the full syntax out of sight, while it stays readable for verification.
        Grid.AddCol("Exp", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.Normal, Ocx11.MyGrid.CESEnum_GridColDataType.TVarChar, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, System.Windows.Forms.DataGridViewColumnSortMode.Automatic, False, True, False, "", System.Windows.Forms.DataGridViewImageCellLayout.Normal, False, 0)
        SearchBox.Grid = Grid
    End Sub
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkButton.Click
        Dim ret As String = ""
        resultFlds = ""
        Dim isvar As Boolean = False, varIndex As Integer = 0
        For i As Integer = 0 To Grid.RowCount - 1
            If Grid.Checked(i) Then
                ' On the first failure the message is shown, the list is cleared and DialogResult
                ' is left unset, so the dialog stays open.
                If Not expWrapper.Verify(typeRequired, Grid.Text(i, ViewItemKind.Exp), ret, isvar, varIndex) Then
                    ErrorControl.EchoMsg(expWrapper.ErrDescription)
                    resultFlds = ""
                    Return
                Else
                    ' Each entry is the expression, then @ and the variable index from Verify, for
                    ' example A.Name@0 when the index is 0.
                    PubFunc.AppItemToList(Grid.Text(i, ViewItemKind.Exp) & "@" & varIndex, resultFlds, ",", False)
                End If
            End If
        Next
        ' Setting DialogResult on the modal form closes it and lets ShowAndReturn continue.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub loadTv()
        tv.AddNode("t0", Localizer.LoadResString("48253", "全部"), "", "", "", False, False, False, Nothing, -1)
        If Not String.IsNullOrEmpty(sourceTables) Then
            Dim myTables = sourceTables.Split(","c)
            For i = 0 To myTables.Length - 1
                ' Child nodes are keyed by their position, so only the root key t0 means all
                ' tables, and the filter compares node text instead of keys.
                tv.AddNode(i, myTables(i), "t0", "", "", False, False, False, Nothing, -1)
            Next
        End If
        tv.SelectedNode = tv.Nodes(0)
        tv.ExpandAll()
    End Sub

    Private Sub tv_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        If Grid.RowCount = 0 Then
            Exit Sub
        End If
        Dim tblName As String = e.Node.Name
        Dim tblAlias As String = e.Node.Text
        Dim visible As Boolean

        ' Hiding the grid while rows are toggled keeps it from redrawing for each row.
        Grid.Hide()
        For i As Integer = 0 To Grid.RowCount - 1
            ' Under Option Compare Text, tree text "a" matches a table column value of "A".
            visible = If(tblName = "t0" OrElse Grid.Text(i, ViewItemKind.Table) = tblAlias, True, False)
            Grid.Rows(i).Visible = visible
            ' Ticks on rows hidden by the filter are kept, and OkButton_Click still returns those
            ' rows.
            Grid.Rows(i).ReadOnly = Not visible
        Next
        Grid.Show()
    End Sub
End Class
End Namespace
