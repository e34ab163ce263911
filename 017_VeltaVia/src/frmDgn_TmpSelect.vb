' Lets the user pick one entry from a cTmps collection, or several when multiSelect is set, and
' hands the chosen id and name back to the caller. ShowAndReturn stores its inputs in the fields,
' and the Load handler then builds the grid columns and a category tree (recent, all, no-class,
' and a class hierarchy taken from each entry's ClassFullName and Path). Selecting a tree node
' refills grd through ShowRecentTmp or ShowTmp. In multi-select mode, checking rows in grd copies
' them into GridSelect, and GridSelect is what OK returns. Option Compare Text makes the string
' comparisons with = below case-insensitive.
Option Compare Text
Imports Ocx11
Imports ESExpression

Public Class frmDgn_TmpSelect

    Private m_oTmps As cTmps
    Private m_sRecRtIds As String
    Private m_bHideTmpNoInGrd As Boolean
    Private m_sRtId, m_sRtName As String
    Private m_bMultiSelect As Boolean

    ''' <summary>
    ''' rtId is both input and output: on entry it is the preselected id, or in multi-select mode a
    ''' comma-separated list that InitGridSelectData splits. rtId and rtName are overwritten only
    ''' when the result is OK.
    ''' </summary>
    Public Function ShowAndReturn(ByVal tmps As cTmps, ByVal recRtIds As String, ByRef rtId As String, ByRef rtName As String, Optional ByVal multiSelect As Boolean = False) As DialogResult
        m_oTmps = tmps
        m_sRecRtIds = recRtIds
        m_bMultiSelect = multiSelect
        m_sRtId = rtId
        MyBase.ShowAndReturn()
        ShowAndReturn = Me.DialogResult

        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            rtId = m_sRtId
            rtName = m_sRtName
        End If

    End Function

    ''' <summary>
    ''' Also reached by double-clicking grd. When GetCurrentRt_ yields no id (grd empty, or nothing
    ''' collected in multi-select), the dialog stays open and DialogResult is left unset.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim rtId As String = "", rtName As String = ""
        Call GetCurrentRt_(rtId, rtName)
        m_sRtId = rtId
        If m_sRtId = "" Then
            Exit Sub
        End If
        m_sRtName = rtName
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub frmDgn_TmpSelect_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Init()
    End Sub

    ''' <summary>
    ''' InitGrd must run before the tree is filled, because selecting the first node raises
    ''' tv_AfterSelect, which adds rows to grd's columns. A missing collection is replaced by an
    ''' empty one so Count can be read.
    ''' </summary>
    Public Sub Init()
        If m_oTmps Is Nothing Then
            m_oTmps = New cTmps
        End If

        InitGrd()
        ShowTree()

        ' Node 0 is the recent node when recent ids were given, otherwise the all node, because
        ' ShowTree removes the recent node.
        If m_oTmps.Count > 0 And tv.Nodes.Count >= 1 Then
            tv.SelectedNode = tv.Nodes(0)
        End If
        InitForm_SearchBox()

    End Sub

    Private Sub InitGrd()
        If m_bMultiSelect Then
            grd.MultiSelect = True

        Else
            grd.MultiSelect = False

        End If

        With grd
            ' A width of 0 hides a column while its text stays readable through grd.Text and
            ' Cells.
            .AddCol(ResourceControl.LoadResString(VeltaVia.Res.C_TmpNo), IIf(m_bHideTmpNoInGrd, 0, 120), MyGrid.CESEnum_GridColEditStyle.GES_NoEdit, MyGrid.CESEnum_GridColDataType.GDT_String)
            .AddCol(ResourceControl.LoadResString(VeltaVia.Res.C_TmpName), IIf(m_bHideTmpNoInGrd, 0, 120), MyGrid.CESEnum_GridColEditStyle.GES_NoEdit, MyGrid.CESEnum_GridColDataType.GDT_String)
            ' The id column is kept hidden so rows can be matched by FindRow and read back in
            ' GetCurrentRt_.
            .AddCol("rtID", 0, MyGrid.CESEnum_GridColEditStyle.GES_NoEdit, MyGrid.CESEnum_GridColDataType.GDT_String)
        End With

        With GridSelect
            .AddCol("", 30, MyGrid.CESEnum_GridColEditStyle.GES_CheckBox, MyGrid.CESEnum_GridColDataType.GDT_String)
            .AddCol(ResourceControl.LoadResString(VeltaVia.Res.C_TmpNo), IIf(m_bHideTmpNoInGrd, 0, 120), MyGrid.CESEnum_GridColEditStyle.GES_NoEdit, MyGrid.CESEnum_GridColDataType.GDT_String)
            .AddCol(ResourceControl.LoadResString(VeltaVia.Res.C_TmpName), IIf(m_bHideTmpNoInGrd, 0, 120), MyGrid.CESEnum_GridColEditStyle.GES_NoEdit, MyGrid.CESEnum_GridColDataType.GDT_String)
            .AddCol("rtID", 0, MyGrid.CESEnum_GridColEditStyle.GES_NoEdit, MyGrid.CESEnum_GridColDataType.GDT_String)

        End With

        ' Multi-select shows GridSelect, prefilled from the incoming ids. Single-select hides it
        ' and collapses the splitter.
        If m_bMultiSelect Then
            grd.ChkMultiSelect = True
            GridSelect.Visible = True
            Call InitGridSelectData()

        Else
            Call AdjustGrid()
        End If

    End Sub

    ''' <summary>
    ''' Assumes GridSelect starts empty, so loop index i is also the new row's index; for example,
    ''' "12,40" fills rows 0 and 1.
    ''' </summary>
    Private Sub InitGridSelectData()
        If m_sRtId = "" Then
            Exit Sub
        End If
        Dim arr() As String
        Dim otmp As cTmp
        arr = Split(m_sRtId, ",")
        For i As Integer = 0 To UBound(arr)
            otmp = m_oTmps.Item(arr(i))
            GridSelect.RowCount += 1
            GridSelect.SetRow(i, "", otmp.RtNo, otmp.RtName, otmp.RtId)
            GridSelect.ImageValue(i, 1) = ImageList1.Images(0)
        Next
    End Sub

    ''' <summary>
    ''' Setting the distance to the container's full height gives the first panel all the space.
    ''' </summary>
    Private Sub AdjustGrid()
        GridSelect.Visible = False
        sptGrid.SplitterDistance = sptGrid.Height

    End Sub

    ''' <summary>
    ''' The three fixed root nodes come first, so the no-class node sits at index 2 until something
    ''' is removed.
    ''' </summary>
    Private Sub ShowTree()
        Dim AddNirvana As Boolean
        Dim classNameNew, path As String
        tv.AddNode(CESEXPRESSION.TMP_MODE_RECENT, ResourceControl.LoadResString(VeltaVia.Res.C_RecentTmp))
        tv.AddNode(CESEXPRESSION.TMP_MODE_ALL, ResourceControl.LoadResString(VeltaVia.Res.C_AllTmp))
        tv.AddNode(CESEXPRESSION.TMP_MODE_NIRVANA, ResourceControl.LoadResString(VeltaVia.Res.C_NirvanaTmp))

        Dim nCnt As Integer = m_oTmps.Count
        With m_oTmps
            Dim oTmp As cTmp
            For i As Integer = 0 To nCnt - 1
                oTmp = .Item(i)
                classNameNew = oTmp.ClassFullName
                If oTmp.Path = "" Then
                    path = ""
                Else
                    ' Strips the leading and trailing slash, so "/A/B/" becomes "A/B" for
                    ' AddClassToTree to split.
                    path = Mid(oTmp.Path, 2, Len(oTmp.Path) - 2)
                End If

                oTmp = Nothing
                If Len(classNameNew) = 0 Then
                    AddNirvana = True
                Else
                    AddClassToTree(classNameNew, path)
                End If
            Next
        End With

        ' The no-class node is dropped when every entry has a class name. This must happen before
        ' the recent node is removed, or the no-class node would shift to index 1 and the index-2
        ' check would miss it.
        If Not AddNirvana And tv.Nodes.Count >= 3 Then

            If tv.Nodes(2).Name = CESEXPRESSION.TMP_MODE_NIRVANA Then
                tv.Remove((tv.Nodes(2).Name))
            End If
        End If
        If String.IsNullOrEmpty(m_sRecRtIds) Then
            If tv.Nodes(0).Name = CESEXPRESSION.TMP_MODE_RECENT Then
                tv.Remove((tv.Nodes(0).Name))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rows follow the order of the recent ids; ids with no matching entry are skipped. For
    ''' example, with "5,9,7" and 9 unknown, RowCount starts at 3, rows 0 and 1 are filled, and the
    ''' count is trimmed to 2.
    ''' </summary>
    Private Sub ShowRecentTmp()
        If Len(m_sRecRtIds) = 0 Then
            Exit Sub
        End If

        Dim arr() As String
        arr = Split(m_sRecRtIds, ",")
        Dim i, j, nCnt As Integer
        j = 0 : nCnt = UBound(arr)
        Dim otmp As cTmp
        grd.Rows.Clear()
        grd.RowCount = nCnt + 1 '设置数据行的初始值为nCnt + 1，这一行必须写在第一次对DataGridView的Rows进行赋值之前  
        For i = 0 To nCnt
            otmp = m_oTmps.Item(arr(i))
            If Not otmp Is Nothing Then
                j += 1
                With otmp
                    ' Multi-select rows carry a leading check value and are ticked if already in
                    ' GridSelect. Single-select rows start with the number, and the row matching
                    ' the preselected id is selected.
                    If m_bMultiSelect Then
                        grd.SetRow(j - 1, False, .RtNo, .RtName, .RtId)
                        If GridSelect.FindRow(4, otmp.RtId) <> -1 Then
                            grd.Checked(j - 1) = True

                        End If
                    Else
                        grd.SetRow(j - 1, .RtNo, .RtName, .RtId)
                        If .RtId = m_sRtId Then
                            grd.SelectedRow(j - 1)
                        End If
                    End If
                End With
            End If
        Next
        If j < grd.RowCount Then
            grd.RowCount = j '设置真正的数据行数  

        End If

    End Sub

    ''' <summary>
    ''' className is the selected node's Name. Class nodes are named "中间类-" plus a path segment, so
    ''' Mid drops that four-character prefix: "中间类-B" gives "B". An entry whose path is "/A/B/C/"
    ''' then matches through "/B/", so a class node lists entries of its whole subtree.
    ''' </summary>
    Private Sub ShowTmp(Optional ByVal className As String = "", Optional ByVal classText As String = "")
        grd.Rows.Clear()
        Dim bShow As Boolean
        Dim i, j As Integer
        j = 0
        With m_oTmps
            Dim oTmp As cTmp
            For i = 0 To .Count - 1
                bShow = False
                oTmp = .Item(i)
                If className = CESEXPRESSION.TMP_MODE_ALL Then '全部文档
                    bShow = True

                ElseIf className = CESEXPRESSION.TMP_MODE_NIRVANA Then '涅槃文档
                    If Len(oTmp.ClassFullName) = 0 Then
                        bShow = True
                    End If
                Else
                    If InPath(Mid(className, Len("中间类-") + 1), oTmp.Path, classText) Then
                        bShow = True
                    End If
                End If
                If bShow Then
                    j = j + 1
                    With oTmp
                        If m_bMultiSelect Then
                            grd.Rows.Add(False, .RtNo, .RtName, .RtId)
                            If GridSelect.FindRow(4, .RtId) <> -1 Then
                                grd.Checked(j - 1) = True
                            End If
                        Else
                            grd.Rows.Add(.RtNo, .RtName, .RtId)
                            If .RtId = m_sRtId Then
                                ' The row just added is the last one, so RowCount - 1 is its
                                ' index.
                                grd.SelectedRow(grd.RowCount - 1)
                            End If
                        End If
                    End With
                End If
                oTmp = Nothing
            Next
        End With
    End Sub

    ''' <summary>
    ''' Node names come from path segments and node texts from the dotted class name, pairing
    ''' element i of each. With "X.Y" and "a/b", node "中间类-a" (text X) goes at the root and "中间类-b"
    ''' (text Y) goes under it. arrPath needs at least as many elements as arr. Because nodes are
    ''' looked up by name only, a segment that is already present is reused wherever it sits.
    ''' </summary>
    Private Sub AddClassToTree(ByVal classFullName As String, ByVal path As String)
        Dim arr() As String
        arr = Split(classFullName, ".")
        Dim arrPath() As String
        arrPath = Split(path, "/")

        Dim i As Integer
        Dim oNode As System.Windows.Forms.TreeNode
        Dim parentName, nodeText As String

        parentName = ""
        For i = 0 To UBound(arr)
            nodeText = "中间类-" + arrPath(i)
            oNode = tv.GetNode(nodeText)
            If oNode Is Nothing Then
                tv.AddNode(nodeText, arr(i), parentName)
            End If
            parentName = nodeText
        Next
    End Sub

    ''' <summary>
    ''' True when the path equals classText, equals "/className/", or contains "/className/"
    ''' anywhere.
    ''' </summary>
    Private Function InPath(ByVal className As String, ByVal path As String, ByVal classText As String) As Boolean
        InPath = False
        If path = classText Or path = "/" + className + "/" Then
            InPath = True
        Else
            If InStr(1, path, "/" + className + "/") > 0 Then
                InPath = True
            End If
        End If
        Return InPath
    End Function

    Private Sub tv_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        Dim classFullName As String
        With tv
            classFullName = .CurrentNode.Name
            ' The search box is reset before the grid is refilled for the new node.
            Call SearchBoxReset()
            If classFullName = CESEXPRESSION.TMP_MODE_RECENT Then
                Call ShowRecentTmp()
            Else
                Call ShowTmp(classFullName, tv.CurrentNode.Name)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Leaves the ByRef arguments untouched when grd has no rows, which btnOK_Click treats as no
    ''' choice. Multi-select collects every GridSelect row through AppItemToList. Single-select
    ''' reads the current row, whose id and name sit in cells 2 and 1 because those rows have no
    ''' check column.
    ''' </summary>
    Private Sub GetCurrentRt_(ByRef rtId As String, Optional ByRef rtName As String = "")
        If grd.RowCount = 0 Then
            Exit Sub
        End If

        If m_bMultiSelect Then
            Dim i As Integer
            For i = 0 To GridSelect.RowCount - 1
                AppItemToList(GridSelect.Text(i, CESEnum_GSel.TmpId), rtId)
                AppItemToList(GridSelect.Text(i, CESEnum_GSel.TmpName), rtName)
            Next

        Else
            rtId = grd.CurrentRow.Cells(2).Value.ToString
            rtName = grd.CurrentRow.Cells(1).Value.ToString

        End If

    End Sub

    Private Sub grd_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grd.CellContentClick
        If e.ColumnIndex <> 0 Then
            Exit Sub
        End If

        ' Ticking appends the row to GridSelect, and unticking removes its first match by id.
        If grd.EditedFormattedValue(e.RowIndex, 0) Then
            GridSelect.RowCount += 1
            GridSelect.SetRow(GridSelect.RowCount - 1, "", grd.Text(e.RowIndex, CESEnum_GH.TmpNo), grd.Text(e.RowIndex, CESEnum_GH.TmpName), grd.Text(e.RowIndex, CESEnum_GH.TmpId))
            GridSelect.ImageValue(GridSelect.RowCount - 1, 1) = ImageList1.Images(0)
        Else
            Dim nRow As Integer = GridSelect.FindRow(CESEnum_GSel.TmpId, grd.Text(e.RowIndex, CESEnum_GH.TmpId))
            If nRow <> -1 Then
                GridSelect.Rows.RemoveAt(nRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Column indexes in grd for multi-select rows, where column 0 holds the check value.
    ''' </summary>
    Private Enum CESEnum_GH
        TmpNo = 1
        TmpName
        TmpId
    End Enum

    ''' <summary>
    ''' Column indexes in GridSelect; Del is the column that gets the image from ImageList1.
    ''' </summary>
    Private Enum CESEnum_GSel
        Del = 1
        TmpNo
        TmpName
        TmpId
    End Enum

    ''' <summary>
    ''' Brings GridSelect in line with every row currently listed in grd: ticked rows are added only
    ''' if their id is absent, and unticked ones are removed. Selections from other tree nodes stay
    ''' in GridSelect.
    ''' </summary>
    Private Sub grd_CheckBoxHeaderClicked(sender As Object, e As DataGridViewCheckBoxHeaderEventArgs) Handles grd.CheckBoxHeaderClicked
        Dim iRowGSel As Integer
        For iRowGDoc As Integer = 0 To grd.RowCount - 1
            If grd.EditedFormattedValue(iRowGDoc, 0) Then
                iRowGSel = GridSelect.FindRow(CESEnum_GSel.TmpId, grd.Text(iRowGDoc, CESEnum_GH.TmpId))
                If iRowGSel = -1 Then '如果不存在，则添加
                    GridSelect.RowCount += 1
                    GridSelect.SetRow(GridSelect.RowCount - 1, "", grd.Text(iRowGDoc, CESEnum_GH.TmpNo), grd.Text(iRowGDoc, CESEnum_GH.TmpName), grd.Text(iRowGDoc, CESEnum_GH.TmpId))
                    GridSelect.ImageValue(GridSelect.RowCount - 1, 1) = ImageList1.Images(0)
                End If
            Else
                iRowGSel = GridSelect.FindRow(CESEnum_GSel.TmpId, grd.Text(iRowGDoc, CESEnum_GH.TmpId))
                If iRowGSel <> -1 Then
                    GridSelect.Rows.RemoveAt(iRowGSel)
                End If
            End If
        Next
    End Sub

    Private Sub grd_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grd.MouseDoubleClick
        btnOK_Click(sender, e)
    End Sub

    ''' <summary>
    ''' A click in column 0 removes the row from GridSelect, and also unticks the matching grd row
    ''' if the current list shows it.
    ''' </summary>
    Private Sub GridSelect_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles GridSelect.CellClick
        If e.ColumnIndex <> 0 Then
            Exit Sub
        End If
        Dim iRowGFLCheck As Integer
        Dim strId As String
        strId = GridSelect.Text(e.RowIndex, CESEnum_GSel.TmpId)
        iRowGFLCheck = grd.FindRow(CESEnum_GH.TmpId, strId)
        If iRowGFLCheck <> -1 Then
            grd.Checked(iRowGFLCheck) = False
        End If
        GridSelect.Rows.RemoveAt(e.RowIndex)
    End Sub

    Private Sub InitForm_SearchBox()
        ' Points the search box at grd as the grid it works on.
        SearchBox.Grid = grd
    End Sub

    Private Sub SearchBoxReset()
        SearchBox.Reset()
    End Sub

End Class
