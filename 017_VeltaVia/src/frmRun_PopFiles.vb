' A dialog for editing a set of files packed in one zip archive. ShowAndReturn runs first: it
' extracts the incoming archive into a sibling "_zip" folder, or wraps a plain file into a new
' archive first, and then shows the form. On load the grid lists the archive's file entries. The
' user can then add, remove and reorder rows. OK repacks every listed path into a fresh archive
' and hands its path and a summary name back through ShowAndReturn's ByRef arguments. FileSelected
' reports the row path whenever a row is entered or its pop button is pressed.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Public Class frmRun_PopFiles
    Inherits BaseDialogForm
    ''' <summary>
    ''' Grid column indexes, in the order InitGrid adds them after its zero-width first column.
    ''' </summary>
    Private Enum CESEnum_Col
        Path = 1
        Name = 2
        Size = 3
    End Enum
    Public Event FileSelected As Action(Of KeyValuePair(Of String, Boolean))
    ''' <summary>
    ''' Archive path, both incoming and outgoing; ShowAndReturn copies it back to the caller only on
    ''' OK.
    ''' </summary>
    Dim m_FilePath As String
    Dim m_Filter As String
    ''' <summary>
    ''' Folder the archive is extracted into, which is also where btnOk writes the new archive.
    ''' </summary>
    Dim DirPath As String
    Dim m_IsAdd As Boolean
    Dim m_DisplayName As String
    Private m_oPopButton As Ocx11.DataGridViewPopButtonEditingControl
    Private Sub frmRun_PopFiles_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Call InitGrid()
        If File.Exists(Me.m_FilePath) Then Call ShowGrid()
        ' BeginInvoke defers the click until loading has finished, so the file picker opens over a
        ' visible form.
        If m_IsAdd Then Me.BeginInvoke(Sub() btnAdd.PerformClick())
        btnStatus()
    End Sub
    ''' <summary>
    ''' Divides once by 1024, then again at most twice while the value stays above 1024, switching
    ''' the label each time and keeping at most two decimals.
    ''' </summary>
    Private Function ToFileSizeString(fileSize As Long) As String
        Dim rtn As String = "字节"
        Dim d As Double
        d = fileSize / 1024
        If d > 1024 Then
            d /= 1024
            rtn = "KB"
        End If
        If d > 1024 Then
            d /= 1024
            rtn = "MB"
        End If
        Return d.ToString("0.##") & " " & rtn
    End Function
    ''' <summary>
    ''' A checked row moves only when its neighbour in the direction of travel is unchecked, so a
    ''' checked block already at the edge stays put. Moving up scans from the top and moving down
    ''' scans from the bottom.
    ''' </summary>
    Private Sub UpDown(isUp As Boolean)
        If isUp Then
            For i As Integer = 1 To grd.RowCount - 1
                If grd.Checked(i) Then
                    If Not grd.Checked(i - 1) Then
                        grd.UpRow(i)
                    End If
                End If
            Next
        Else
            For i As Integer = grd.RowCount - 2 To 0 Step -1
                If grd.Checked(i) Then
                    If Not grd.Checked(i + 1) Then
                        grd.DownRow(i)
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Down is enabled when an unchecked row follows the first checked row, and Up when one
    ''' precedes the last checked row. Example: with four rows and only row 3 checked, the forward
    ''' scan ends without a gap, so Down is off. The backward scan meets unchecked row 2, so Up is
    ''' on.
    ''' </summary>
    Private Sub BtnStatus()
        If grd.CheckedRowsCount > 0 Then
            btnDel.Enabled = True
            Dim indexStart As Integer = -1
            Dim endMiddle As Boolean = False
            Dim startMiddle As Boolean = False
            For i As Integer = 0 To grd.RowCount - 1
                If indexStart <> -1 AndAlso Not grd.Checked(i) Then
                    startMiddle = True
                    Exit For
                End If
                If grd.Checked(i) AndAlso indexStart = -1 Then
                    indexStart = i
                End If
            Next
            indexStart = -1
            For i As Integer = grd.RowCount - 1 To 0 Step -1
                If indexStart <> -1 AndAlso Not grd.Checked(i) Then
                    endMiddle = True
                    Exit For
                End If
                If grd.Checked(i) AndAlso indexStart = -1 Then
                    indexStart = i
                End If
            Next
            btnUp.Enabled = endMiddle
            btnDown.Enabled = startMiddle
        Else
            btnUp.Enabled = False
            btnDown.Enabled = False
            btnDel.Enabled = False
        End If
    End Sub
    Private Sub InitGrid()
        With grd
            .ClearCols()
            .AddCol("", 0)
            .AddCol(LoadResString("Path"), 180, Ocx11.MyGrid.CESEnum_GridColEditStyle.PopButton)
            .AddCol(LoadResString("Name"), 100)
            .RowCount = 0
            .ChkMultiSelect = True
        End With
    End Sub
    ''' <summary>
    ''' Returns OK and writes filePath and displayName only when the base dialog returns OK.
    ''' Otherwise it falls through to the default value, DialogResult.None.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByRef filePath As String, ByRef displayName As String, filter As String, Optional isAdd As Boolean = False, Optional editable As Boolean = False) As DialogResult
        Me.m_FilePath = filePath
        Me.m_Filter = filter
        Me.m_IsAdd = isAdd
        If String.IsNullOrEmpty(Me.m_FilePath) Then
            Me.m_FilePath = Reflection.Assembly.GetExecutingAssembly.CodeBase & "\InputFilterDemo\InputFilterDemo" & Date.Now.Ticks.ToString
        End If
        ' Built from the argument rather than m_FilePath, so an empty argument gives the bare
        ' "_zip" folder name.
        DirPath = filePath & "_zip"
        If File.Exists(Me.m_FilePath) Then
            Dim zip As New ICSharpCode.SharpZipLib.Zip.FastZip
            Try
                ' Only names ending in ".zip_" or ".rar_" followed by digits are extracted
                ' directly. Any other name is thrown into the Catch so it is wrapped first.
                If Not System.Text.RegularExpressions.Regex.IsMatch(filePath, "\.zip_\d+$") AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(filePath, "\.rar_\d+$") Then Throw New System.Exception("")
                zip.ExtractZip(filePath, DirPath, Nothing)
            Catch ex As Exception
                ' Packs the single file into "<path>.rar" under its name with any ".zip_<digits>"
                ' suffix removed. That new archive then becomes m_FilePath and is extracted.
                Dim neww = ICSharpCode.SharpZipLib.Zip.ZipFile.Create(filePath & ".rar")
                neww.BeginUpdate()
                neww.Add(filePath, System.Text.RegularExpressions.Regex.Replace(IO.Path.GetFileName(filePath), "\.zip_\d+$", ""))
                neww.CommitUpdate()
                neww.Close()
                Me.m_FilePath = filePath & ".rar"
                zip.ExtractZip(Me.m_FilePath, DirPath, Nothing)
            End Try
        End If
        If Not editable Then SplitContainer1.Panel2Collapsed = True
        If MyBase.ShowAndReturn = Windows.Forms.DialogResult.OK Then
            filePath = Me.m_FilePath
            displayName = Me.m_DisplayName
            Return Windows.Forms.DialogResult.OK
        End If
    End Function
    Private Sub ShowGrid()
        Dim zip As New ICSharpCode.SharpZipLib.Zip.ZipFile(m_FilePath)
        Dim j As Integer = 0
        grd.Rows.Clear()
        ' The row count is set to the total entry count, but j advances only for file entries, so
        ' directory entries are skipped without leaving gaps in the filled rows.
        grd.RowCount = zip.Count
        For i As Integer = 0 To zip.Count - 1
            Dim item = zip.EntryByIndex(i)
            If Not item.IsFile Then Continue For
            ' The Path column points at the extracted copy in DirPath, not at the entry inside the
            ' archive.
            grd.SetRow(j, {DirPath & "\" & item.Name, item.Name, ToFileSizeString(item.Size)})
            Dim compressedSize As Integer = zip.EntryByIndex(i).CompressedSize
            j += 1
        Next
        zip.Close()
        If grd.CurrentRow IsNot Nothing Then
            ' Raises FileSelected for the initial row, which the grid would not report by itself.
            grd_RowEnter(grd, New DataGridViewCellEventArgs(0, grd.CurrentRow.Index))
        End If
    End Sub
    Private Sub btnAdd_Click(sender As Object, e As System.EventArgs) Handles btnAdd.Click
        ' The picker result is a "|"-separated list of paths.
        Dim ss = SelectFileDlg(m_Filter, "", True, "", Windows.Forms.DialogResult.OK, True)
        Dim newfiles As New List(Of String)
        For i As Integer = 0 To grd.Rows.Count - 1
            newfiles.Add(grd.Text(i, CESEnum_Col.Name))
        Next
        If Not String.IsNullOrEmpty(ss) Then
            For Each item In ss.Split("|")
                ' A picked file whose name matches an existing row replaces that row's path
                ' instead of adding a duplicate.
                If newfiles.Contains(IO.Path.GetFileName(item)) Then
                    For i As Integer = 0 To grd.Rows.Count - 1
                        If grd.Text(i, CESEnum_Col.Name) = IO.Path.GetFileName(item) Then
                            grd.Text(i, CESEnum_Col.Path) = item
                            Exit For
                        End If
                    Next
                Else
                    grd.Rows.Add()
                    Dim fi = My.Computer.FileSystem.GetFileInfo(item)
                    grd.SetRow(grd.Rows.Count - 1, {item, IO.Path.GetFileName(item), ToFileSizeString(fi.Length)})
                End If
            Next
        End If
        btnStatus()
    End Sub
    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Dim files As New List(Of String)
        Dim names As String = ""
        Dim tip As String = ""
        ' An empty grid clears both outputs and still closes with OK, so the caller receives an
        ' empty path.
        If grd.Rows.Count = 0 Then
            Me.m_FilePath = ""
            Me.m_DisplayName = ""
            DialogResult = Windows.Forms.DialogResult.OK
            Return
        End If
        For i As Integer = 0 To grd.Rows.Count - 1
            files.Add(grd.Text(i, CESEnum_Col.Path))
            names &= IO.Path.GetFileName(grd.Text(i, CESEnum_Col.Path)) & ","
        Next
        tip = String.Format("等{0}个文件。", files.Count)
        names = names.Trim(",")
        ' Keeps the name list plus tip near 100 characters. Example: the tip for 12 files is 7
        ' characters long, so 90 characters are kept, then "...", then the tip.
        If names.Length > 100 Then names = names.Substring(0, 100 - tip.Length - 3) & "..."
        Me.m_DisplayName = names & tip
        ' Ticks plus the user id give a new archive name on each confirmation.
        Me.m_FilePath = DirPath & "\" & Date.Now.Ticks.ToString & g_newConnState.loginInfo.userId.ToString & ".rar"

        If Not Directory.Exists(Path.GetDirectoryName(Me.m_FilePath)) Then
            Directory.CreateDirectory(Path.GetDirectoryName(Me.m_FilePath))
        End If
        Dim zip = ICSharpCode.SharpZipLib.Zip.ZipFile.Create(Me.m_FilePath)
        zip.BeginUpdate()
        For Each item In files
            ' Each file is stored under its bare file name.
            zip.Add(item, IO.Path.GetFileName(item))
        Next
        zip.CommitUpdate()
        zip.Close()

        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnDel_Click(sender As System.Object, e As System.EventArgs) Handles btnDel.Click
        ' Removes rows from the bottom up so that each deletion does not shift the rows still to
        ' be visited.
        For i As Integer = grd.RowCount - 1 To 0 Step -1
            If grd.Checked(i) Then grd.Rows.RemoveAt(i)
        Next
        BtnStatus()
    End Sub

    Private Sub grd_RowEnter(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.RowEnter
        Dim f = grd.Text(e.RowIndex, CESEnum_Col.Path)
        If String.IsNullOrEmpty(f) Then Return
        ' False marks a selection by row entry; grd_popup sends True for the pop button.
        RaiseEvent FileSelected(New KeyValuePair(Of String, Boolean)(f, False))
    End Sub

    Private Sub grd_CellValueChanged(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellValueChanged
        BtnStatus()
    End Sub

    Private Sub grd_EditingControlShowing(sender As Object, e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles grd.EditingControlShowing
        Try
            ' With Option Strict Off this conversion happens at run time. A control of another
            ' type throws here, and the exception is reported through EchoError.
            m_oPopButton = e.Control
            m_oPopButton.SinglePopUp = True
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub grd_popup(sender As Object, e As Ocx11.BtnPopupEventArgs) Handles grd.popup
        Dim f = grd.Text(e.RowIndex, CESEnum_Col.Path)
        RaiseEvent FileSelected(New KeyValuePair(Of String, Boolean)(f, True))
    End Sub


    ''' <summary>
    ''' Buttons are re-evaluated after every move, since the checked rows may have reached an edge.
    ''' </summary>
    Private Sub btnUp_Click(sender As System.Object, e As System.EventArgs) Handles btnUp.Click
        UpDown(True)
        BtnStatus()
    End Sub

    Private Sub btnDown_Click(sender As System.Object, e As System.EventArgs) Handles btnDown.Click
        UpDown(False)
        BtnStatus()
    End Sub
End Class
