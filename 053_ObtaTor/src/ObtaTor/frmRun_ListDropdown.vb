' Shows a borderless dropdown under an input box that lists rows of a standard list. The user
' filters the rows by typing and picks one row by click or Enter, or several through the checkbox
' column and OK, and the choice goes back to the caller. ShowAndReturn stores the parameters,
' installs a global mouse hook that cancels the dialog when a click lands outside the form, and
' blocks in ShowDialog. Load then fetches the list definition and column formats, runs the query,
' binds the grid and sizes the window. Picture columns are swapped for byte-array columns, and
' each array's hash code leads back to its original image for a hover preview. Checked rows are
' tracked as DataRows so their checks can be restored after the typed filter changes.
Option Compare Text

Namespace ObtaTor
Public Class frmRun_ListDropdown
    Inherits BaseDialogForm

    ''' <summary>
    ''' Its MouseEvent handler is attached and the hook set in ShowAndReturn, and it is unhooked
    ''' only after ShowDialog returns.
    ''' </summary>
    Private Mousehook As New NativeMethods.MouseHook
    ''' <summary>
    ''' Factor from NativeMethods.Zoom that PointInRect multiplies into the form bounds before
    ''' comparing them with hook coordinates.
    ''' </summary>
    Private mZoom As Integer
    ''' <summary>
    ''' 登录的角色Id
    ''' </summary>
    ''' <remarks></remarks>
    Private mRtId As String
    ''' <summary>
    ''' 本次登录的会话的口令
    ''' </summary>
    ''' <remarks></remarks>
    Private mKK As String
    ''' <summary>
    ''' 表达式
    ''' </summary>
    ''' <remarks></remarks>
    Private mSpec As String

    ''' <summary>
    ''' 标准列表名称
    ''' </summary>
    ''' <remarks></remarks>
    Private mStdName As String
    ''' <summary>
    ''' 标准列表定义
    ''' </summary>
    ''' <remarks></remarks>
    Private mList As ESStdList
    ''' <summary>
    ''' 标准列表仓库
    ''' </summary>
    ''' <remarks></remarks>
    Private mListRepo As New ESStdListRepo

    Private mConn As String
    Private mListFill As String
    Private mMultiSelect As Boolean
    Private mGrpSpec As String
    ''' <summary>
    ''' 记录所有选择的记录的
    ''' </summary>
    ''' <remarks></remarks>
    Private mSelectedItems(,) As String = Nothing
    ''' <summary>
    ''' 符合条件的明细数据集
    ''' </summary>
    ''' <remarks></remarks>
    Private mRecordset As CLDBCommon.IESRecordset
    ''' <summary>
    ''' Row index under the last CellMouseDown, -1 for header hits; CellMouseUp compares it with the
    ''' release row to tell a plain click from a drag.
    ''' </summary>
    Private mMouseDownRow As Integer
    ''' <summary>
    ''' Key为String的原因主要是用于存储列的显示格式时，列名是从接口中得到，而不是数据集
    ''' </summary>
    ''' <remarks></remarks>
    Private _colFormat As New Dictionary(Of String, String)
    Private limitSelectRecords As Integer = -1

    ''' <summary>
    ''' Set by grd_ModifierKeyDown and cleared by grd_KeyUp; CellMouseUp reads them to choose
    ''' between toggling rows and only checking them.
    ''' </summary>
    Private isShiftDown As Boolean = False
    Private isCtrlDown As Boolean = False
    ''' <summary>
    ''' While True, FrmONMouseEvent ignores every hook message, so outside clicks do not close the
    ''' dropdown.
    ''' </summary>
    Private bEndShowWhenClickOtherControl As Boolean = False

    Private mergeFill As Boolean
    Private separatorChar As String
    ''' <summary>
    ''' DefaultView of the bound table; its RowFilter carries the typed filter, and its index order
    ''' maps grid rows back to DataRows.
    ''' </summary>
    Private dViewData As DataView

    ''' <summary>
    ''' 存储判断是数值型的字段的字典，Key是字段的中文名称，Value是存储字段类型对象
    ''' </summary>
    ''' <remarks></remarks>
    Private dicIsNumCol As New Dictionary(Of String, CESEnum_BaseType)

    ''' <summary>
    ''' 红色线框的位置大小和控件一模一样
    ''' </summary>
    ''' <remarks></remarks>
    Private drectInput As Rectangle
    ''' <summary>
    ''' 存储已经选择的数据集
    ''' </summary>
    ''' <remarks></remarks>
    Dim _curSelectedDataTables As New List(Of DataRow)
    ''' <summary>
    ''' 显示缩略图的列
    ''' </summary>
    ''' <remarks></remarks>
    Dim _thumbColumns As New List(Of String)
    ''' <summary>
    ''' 缩略图
    ''' </summary>
    ''' <remarks></remarks>
    Dim _frmCasePic As Form

    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' Tests a hook point against the form bounds scaled by mZoom, edges included; e.g. Left 100,
    ''' Width 200 and mZoom 2 accept X from 200 to 600.
    ''' </summary>
    Private Function PointInRect(ByVal p As System.Drawing.Point) As Boolean

        If p.X < Me.Left * mZoom OrElse p.X > (Me.Left + Me.Width) * mZoom Then
            Return False
        End If

        If p.Y < Me.Top * mZoom OrElse p.Y > (Me.Top + Me.Height) * mZoom Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Keeps the caller's input rectangle so ReCalcGridNHeightAndWidth can move the form above the
    ''' input or right-align it with the input when it would leave the screen.
    ''' </summary>
    Private Sub SetDropdownRect(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer,
          ByVal height As Integer)
        drectInput = New Rectangle
        With drectInput
            .Y = top
            .X = left
            .Width = width
            .Height = height
        End With
    End Sub

    ''' <summary>
    '''鼠标钩子点击事件
    ''' </summary>
    ''' <param name="MouseMsg"></param>
    ''' <param name="Cp"></param>
    ''' <remarks></remarks>
#Region "鼠标钩子点击事件"
    ''' <summary>
    ''' Cancels and closes the dialog when a hook message reports a point outside the form.
    ''' </summary>
    Private Sub FrmONMouseEvent(MouseMsg As Integer, Cp As Point)

        If bEndShowWhenClickOtherControl Then Return

        ' Messages &H200 never close the form; only other messages are tested against the form
        ' bounds.
        If MouseMsg = &H200 Then
            Return
        End If

        If PointInRect(Cp) = False Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Stores the query parameters for Load, positions the form under the input and runs it
    ''' modally, returning the dialog result.
    ''' </summary>
    Public Function ShowAndReturn(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer,
            ByVal height As Integer, rtId As String, kk As String, stdName As String, v As String, spec As String, listFill As String, multiSelect As Boolean, grpSpec As String, conn As String, ByVal list As ESStdList, ByRef selectedItems(,) As String, Optional limitNum As Integer = -1, Optional mergeFill As Boolean = False, Optional separatorChar As String = "") As Windows.Forms.DialogResult

        mZoom = NativeMethods.Zoom

        ' The hook must be live before ShowDialog blocks, and it stays active for the whole modal
        ' loop.
        AddHandler Mousehook.MouseEvent, AddressOf FrmONMouseEvent
        Mousehook.SetHook()

        SetDropdownRect(left, top, width, height)

        mSpec = spec
        mStdName = stdName
        mListFill = listFill
        mRtId = rtId
        mKK = kk
        mMultiSelect = multiSelect
        mGrpSpec = grpSpec
        limitSelectRecords = limitNum

        mList = list

        Me.mergeFill = mergeFill
        Me.separatorChar = separatorChar

        ' A non-empty spec or grpSpec overwrites the list's own expression or group expression
        ' before Load runs the query.
        If mSpec <> "" Then
            mList.ExpSpec = mSpec
        End If

        If mGrpSpec <> "" Then
            mList.GrpSpec = mGrpSpec
        End If

        mConn = conn
        ' Zero or negative coordinates leave the form at its starting position; otherwise it opens
        ' directly below the input, e.g. top 300 and height 24 give Top 324.
        If left > 0 Then
            Me.Left = left
        End If

        If top > 0 Then
            Me.Top = top + height
        End If

        ' Load later replaces this width with half the screen width, and ReCalcGridNHeightAndWidth
        ' then narrows it.
        Me.Width = width

        Dim ret As DialogResult = MyBase.ShowDialog()
        ' selectedItems is written only on OK, so a cancel by an outside click leaves the caller's
        ' array as it was.
        If ret = DialogResult.OK Then
            selectedItems = mSelectedItems
        End If

        Mousehook.Unhook()

        Return ret
    End Function

    ''' <summary>
    ''' 窗体加载
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
#Region "窗体加载"
    ''' <summary>
    ''' Connects the repository, loads the list if none was passed, reads column formats, queries
    ''' and binds the grid, then sizes the form.
    ''' </summary>
    Private Sub frmRun_ListDropdown_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Any error below jumps to Trap and is shown through ErrorControl.EchoError. Execution
        ' resumes at L1, which ends the sub, so the remaining steps are skipped.
        On Error GoTo Trap

        mListRepo.Connect(AppState.ConnState, "", "")
        ' When the caller passed no list, it is read by name; a missing list raises the
        ' repository's own error number and text.
        If mList Is Nothing Then
            mList = mListRepo.GetOne(mStdName)
            If mList Is Nothing Then
                Err.Raise(mListRepo.ErrNumber, , mListRepo.ErrDescription)
            End If
        End If
        ' Order matters: column formats must exist before InitCmpt binds the grid, and sizing
        ' needs the bound columns and rows.
        LoadColFormat()
        Dim curScreen = Screen.FromPoint(Windows.Forms.Control.MousePosition)
        Me.Width = curScreen.Bounds.Width / 2

        InitCmpt()

        ReCalcGridNHeightAndWidth()
        Exit Sub

Trap:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L1
L1:
    End Sub
#End Region

    ''' <summary>
    ''' 重新计算宽度和高度
    ''' </summary>
    ''' <remarks></remarks>
#Region "重新计算宽度和高度"
    ''' <summary>
    ''' Fits the form to the grid's visible columns and rows, capped by the current height and half
    ''' the screen width, then keeps it on screen.
    ''' </summary>
    Private Sub ReCalcGridNHeightAndWidth()
        ' Visible columns by their Visible property: Mono's GetColumnsWidth/GetLastColumn find none by the Visible state.
        Dim visibleCols = Me.grd.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible)
        Dim gridColWidth = visibleCols.Sum(Function(c) c.Width)
        Dim gridLastColWidth = visibleCols.Last().Width

        ' The last column's width is left out and 10 is added, e.g. visible widths 80, 120 and 200
        ' give 80 + 120 + 10 = 210.
        gridColWidth -= gridLastColWidth
        gridColWidth += 10

        Dim gridRowHeight = Me.grd.Rows.GetRowsHeight(DataGridViewElementStates.Visible)

        ' With no visible rows, the template row height is used so the form keeps room for one
        ' row.
        If gridRowHeight = 0 Then
            gridRowHeight = Me.grd.RowTemplate.Height
        End If

        ' True when the rows are taller than the space below the grid's top; the width then gains
        ' 20 pixels scaled by DpiX/96, e.g. 30 at 144 dpi.
        Dim areNotEnoughSpace = gridRowHeight + Me.grd.Location.Y + 1 > Me.Height

        ' Shrinks the form so the grid just fits its rows plus 3 pixels, but never grows it, e.g.
        ' form 400, grid 300 and rows 110 give Min(400, 400 - 300 + 113) = 213.
        Me.Height = Math.Min(Me.Height, Me.Height - Me.grd.Height + gridRowHeight + 3)

        Dim curScreen = Screen.FromPoint(Windows.Forms.Control.MousePosition)

        ' The width fits the column total but is capped at half the width of the screen under the
        ' mouse.
        Me.Width = Math.Min(curScreen.Bounds.Width / 2, Me.Width - Me.grd.Width + gridColWidth + 3 + IIf(areNotEnoughSpace, 20 * MetroFramework.DpiHelper.DpiX / 96, 0))

        Dim sc As Screen = Screen.FromControl(Me)

        ' If the form would run past the bottom of the screen, it is moved to end at the input's
        ' top edge instead of opening below it.
        If Me.Bottom > sc.Bounds.Bottom Then
            Me.Top = (drectInput.Y - Me.Height)
        End If

        ' If it would pass the right edge, its right side is aligned with the input's right side.
        If Me.Right > sc.Bounds.Right Then
            Me.Left = (drectInput.X + drectInput.Width - Me.Width)
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Builds the search column map and the thumbnail column list from the list fields, turns the
    ''' recordset into a table, and binds it with hidden columns and formats.
    ''' </summary>
    Private Sub InitDisplayLayout()
        Me.grd.RowHeadersVisible = False
        Me.grd.ColumnHeadersVisible = False

        Me.grd.ChkMultiSelect = mMultiSelect

        '前面选择的列数，如多选时的first列，单选不需要增加first列时为0
        Dim chkCount As Integer, hidedCol As String = ""
        ' A leading _rowNum field shifts every list field's grid position by one and is hidden
        ' itself, so list field 3 has position 4 in hidedCol.
        If mRecordset.fieldName(0) = "_rowNum" Then
            chkCount = 1
            hidedCol = 1
        End If

        Dim numCol As Integer = 1

        Dim strColname As String

        _thumbColumns.Clear()
        _curSelectedDataTables.Clear()
        Me.dicIsNumCol.Clear()

        Dim i As Integer

        For i = 1 To mList.CountListFld

            Dim listfld As CESType_ListFld = mList.ListFld(i - 1)

            ' The display name is used when set, otherwise the field name; this is the key for
            ' dicIsNumCol, _thumbColumns and the grid column lookup below.
            strColname = IIf(String.IsNullOrEmpty(listfld.DispName), listfld.FldName, listfld.DispName)

            If listfld.Hidden Then
                PubFunc.AppItemToList(CStr(i + chkCount), hidedCol, ",", False)
            Else
                ' dicIsNumCol holds the visible columns ResolveSpec searches; picture columns are
                ' left out only when thumbnails are shown in the grid. Dictionary.Add throws on a
                ' repeated name.
                If mList.ThumbShowInGrid Then
                    If listfld.BaseType <> CESEnum_BaseType.pic Then
                        dicIsNumCol.Add(strColname, CType(listfld.BaseType, CESEnum_BaseType))
                    End If
                Else
                    dicIsNumCol.Add(strColname, CType(listfld.BaseType, CESEnum_BaseType))
                End If
            End If

            ' Visible picture fields are collected even when ThumbShowInGrid is off; LoadThumb and
            ' the column styling below check that flag themselves.
            If listfld.BaseType = CESEnum_BaseType.pic AndAlso listfld.Hidden = False Then
                Me._thumbColumns.Add(strColname)
            End If

            listfld = Nothing

        Next

        ' LoadThumb must run before SetDataSource so the grid binds to the byte-array picture
        ' columns.
        Dim dt As System.Data.DataTable = TransData.TransRs(mRecordset, "", Nothing, 0, 0)
        LoadThumb(dt)

        Me.grd.SetDataSource(dt, hidedCol, "", SortOrder.None, New Hashtable(_colFormat))
        dViewData = dt.DefaultView

        Me.grd.ClearSelection()

        ' Hover highlighting is wired only for single selection, where a click picks the row at
        ' once.
        If Not mMultiSelect Then
            AddHandler Me.grd.CellMouseEnter, AddressOf grd_CellMouseEnterHighlight
            AddHandler Me.grd.CellMouseLeave, AddressOf grd_CellMouseLeaveHighlight
        End If

        If mList.ThumbShowInGrid Then

            If _thumbColumns.Count > 0 Then

                Dim dgvCol As DataGridViewColumn

                For Each strColname In _thumbColumns
                    dgvCol = Me.grd.Columns.Item(strColname)

                    ' Only image columns get Zoom layout and a Nothing NullValue, so rows without
                    ' a thumbnail show nothing instead of the default placeholder image.
                    If TypeOf (dgvCol) Is DataGridViewImageColumn Then
                        CType(dgvCol, System.Windows.Forms.DataGridViewImageColumn).ImageLayout = DataGridViewImageCellLayout.Zoom
                        dgvCol.DefaultCellStyle.NullValue = Nothing
                    End If

                Next

            End If
        End If

    End Sub

    ''' <summary>
    '''为明细数据集中的图片列赋值，卸赋值是byte[]类型，否则MetroGrid隐藏列时会Reload明细数据，那时图像已经更新到数据表中而不是mRecordset集合中
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <remarks></remarks>
    Private Sub LoadThumb(dt As DataTable)

        ' _dic is rebuilt on each load, so no entry from an earlier table remains.
        _dic.Clear()

        Dim cnt As Integer = dt.Rows.Count

        Dim dicByte As New Dictionary(Of String, Byte())
        Dim strId, strLocalId As String

        Dim r As Integer

        ' Nothing is changed unless thumbnails are shown in the grid and at least one visible
        ' picture column exists.
        If mList.ThumbShowInGrid AndAlso _thumbColumns.Count > 0 Then

            Dim strCaseId As String = ""

            For Each strLocalId In _thumbColumns
                For r = 0 To cnt - 1
                    If IsDBNull(dt.Rows(r)(strLocalId)) Then Continue For
                    strId = CStr(dt.Rows(r)(strLocalId))

                    ' Only values starting with "P" are collected into strCaseId for fetching;
                    ' other values end up empty if the column is replaced below.
                    If Not strId.StartsWith("P") Then Continue For

                    PubFunc.AppItemToList(strId, strCaseId, ",", False)
                Next
            Next

            If Not String.IsNullOrEmpty(strCaseId) Then

                Dim oCasePic As New ESCasePic
                oCasePic.Connect(AppState.ConnState, "", "")

                ' Thumbnail and original files are fetched into workDir\sesId; each returned pair
                ' holds the thumbnail path in Item1 and the original path in Item2.
                Dim dicPaths = oCasePic.GetThumbAndOriToLocal(strCaseId, AppState.ConnState.loginInfo.workDir & "\" & AppState.ConnState.loginInfo.sesId, Me.mList.MouseEnterShowPic)

                If dicPaths IsNot Nothing AndAlso dicPaths.Count > 0 Then
                    For Each strId In dicPaths.Keys()
                        If dicPaths.ContainsKey(strId) Then
                            Dim pair = dicPaths.Item(strId)
                            Dim img As Image = Nothing
                            Dim imgBytes() As Byte = Nothing

                            Dim psOri As String = ""
                            ' The original path is kept only when hover preview is on and its file
                            ' exists; otherwise PicPath stays empty and the hover handler shows
                            ' nothing.
                            If Me.mList.MouseEnterShowPic AndAlso System.IO.File.Exists(pair.Item2) Then
                                psOri = pair.Item2
                            End If

                            If System.IO.File.Exists(pair.Item1) Then
                                img = Image.FromFile(pair.Item1)
                                ' The thumbnail is re-encoded in its own format into a byte array.
                                ' The Image is disposed right after, releasing the file.
                                Using ms As New System.IO.MemoryStream
                                    img.Save(ms, img.RawFormat)
                                    imgBytes = ms.ToArray
                                    dicByte.Add(strId, imgBytes)

                                    Dim info As New PicInfo()
                                    info.PicPath = psOri
                                    info.PicKey = strId

                                    ' The key is the array's hash code, which for arrays follows
                                    ' the instance, not the content. The same instance goes into
                                    ' every row with that id, so any of those cells finds the
                                    ' entry again.
                                    _dic.Add(imgBytes.GetHashCode, info)
                                End Using
                            End If

                            If img IsNot Nothing Then
                                img.Dispose()
                            End If
                        End If
                    Next
                End If
            End If

            ' Each picture column is replaced by a Byte[] column appended at the end and filled by
            ' id. The old column is then removed, and the new one is renamed and moved to the old
            ' ordinal, e.g. column 2 of 5 stays at 2.
            If _dic.Count > 0 Then
                Dim columnName As String
                For Each columnName In _thumbColumns
                    Dim dcustomColumn As DataColumn
                    Dim dcol As System.Data.DataColumn = dt.Columns.Item(columnName)
                    Dim intIndex As Integer = dcol.Ordinal
                    dcustomColumn = New DataColumn
                    dcustomColumn.DataType = System.Type.GetType("System.Byte[]")
                    dt.Columns.Add(dcustomColumn)

                    For r = 0 To cnt - 1
                        If IsDBNull(dt.Rows(r)(columnName)) Then Continue For

                        strId = CStr(dt.Rows(r)(columnName))

                        If dicByte.ContainsKey(strId) Then
                            ' The new column is the last one, so Columns.Count - 1 addresses it;
                            ' ids without bytes leave DBNull.
                            dt.Rows(r)(dt.Columns.Count - 1) = dicByte.Item(strId)
                        End If
                    Next

                    dt.Columns.Remove(dcol)
                    dcustomColumn.ColumnName = columnName
                    dcustomColumn.SetOrdinal(intIndex)
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Maps the hash code of each thumbnail byte array to its id and original-image path; LoadThumb
    ''' fills it, and the hover handler and getIdByHash read it.
    ''' </summary>
    Private _dic As New Dictionary(Of Integer, PicInfo)

    Private Structure PicInfo
        Public PicPath As String
        Public PicKey As String
    End Structure

    ''' <summary>
    ''' A registered byte array yields its PicKey; an unknown array, Nothing or DBNull yields an
    ''' empty string; any other value yields its ToString text.
    ''' </summary>
    Private Function getIdByHash(value As Object) As String

        If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty

        If value.GetType Is System.Type.GetType("System.Byte[]") Then
            Dim hash As Integer = value.GetHashCode
            If _dic.ContainsKey(hash) Then
                Return _dic(hash).PicKey
            Else
                Return String.Empty
            End If
        Else
            Return value.ToString
        End If
    End Function

    ''' <summary>
    ''' Single selection only: a click on a data row selects it and passes it straight to
    ''' GetCurrSelectRecords, while header clicks (row -1) are ignored.
    ''' </summary>
    Private Sub grd_CellMouseClick(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grd.CellMouseClick
        If mMultiSelect Then
            Exit Sub
        End If
        If e.RowIndex < 0 Then
            Return
        End If
        Me.grd.SelectedRow(e.RowIndex)

        GetCurrSelectRecords()
    End Sub

    ''' <summary>
    ''' Shows the original image near the cursor when ThumbShowInGrid and MouseEnterShowPic are both
    ''' on and the cell holds a registered byte array whose original file exists.
    ''' </summary>
    Private Sub grd_CellMouseEnter(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellMouseEnter
        If e.RowIndex < 0 Then Exit Sub
        If e.ColumnIndex < 0 Then Exit Sub
        If Not Me.mList.ThumbShowInGrid Then Exit Sub
        If Not Me.mList.MouseEnterShowPic Then Exit Sub

        Dim o As Object = Me.grd.Rows(e.RowIndex).Cells(e.ColumnIndex).Value

        If o Is Nothing Then Exit Sub

        Dim hash As Integer = o.GetHashCode()

        If Not _dic.ContainsKey(hash) Then
            Exit Sub
        End If

        Dim info = _dic(hash)

        If IO.File.Exists(info.PicPath) Then
            ShowBigPic(Image.FromFile(_dic.Item(hash).PicPath))
        End If
    End Sub

    ''' <summary>
    ''' Any cell leave hides the preview; the next qualifying cell entry shows it again.
    ''' </summary>
    Private Sub grd_CellMouseLeave(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellMouseLeave
        HidePicBox()
    End Sub

    ''' <summary>
    ''' Hides rather than closes, so ShowPic reuses the same form; before the first preview it does
    ''' nothing.
    ''' </summary>
    Public Sub HidePicBox()
        If _frmCasePic Is Nothing Then Exit Sub

        _frmCasePic.Hide()
    End Sub

    ''' <summary>
    ''' Creates one borderless, topmost preview form on first use and reuses it afterwards. Each
    ''' call swaps in a new zoomed PictureBox, sizes the form and shows it at the given screen
    ''' point.
    ''' </summary>
    Private Sub ShowPic(obj As Image, ByVal showLocation As System.Drawing.Point, ByVal Width As Integer, ByVal Height As Integer)

        If _frmCasePic Is Nothing Then
            _frmCasePic = New Form

            With _frmCasePic
                .FormBorderStyle = Windows.Forms.FormBorderStyle.None
                .ShowInTaskbar = False
                .TopMost = True
            End With
        End If

        Dim pic As New PictureBox

        With pic
            .Image = obj
            .Dock = DockStyle.Fill
            .SizeMode = PictureBoxSizeMode.Zoom
            .BorderStyle = BorderStyle.Fixed3D
        End With

        With _frmCasePic
            .Width = Width
            .Height = Height
            ' Old controls and their images are disposed back to front so the indexes stay valid
            ' during disposal, then the collection is cleared.
            For i As Integer = .Controls.Count - 1 To 0 Step -1
                Dim oldCtl As Control = .Controls(i)
                Dim oldImg As Image = Nothing
                If TypeOf oldCtl Is PictureBox Then oldImg = CType(oldCtl, PictureBox).Image
                oldCtl.Dispose()
                If oldImg IsNot Nothing Then oldImg.Dispose()
            Next
            .Controls.Clear()
            .Controls.Add(pic)
            .Location = showLocation
            .Show()
        End With

    End Sub

    ''' <summary>
    ''' Places a preview half the working area in size on the side of the cursor that has more room,
    ''' 10 pixels away.
    ''' </summary>
    Private Sub ShowBigPic(obj As Image)

        Dim curPos As System.Drawing.Point = Control.MousePosition

        Dim secondMonitor As Screen = Screen.FromPoint(curPos)

        Dim xMax As Integer = secondMonitor.WorkingArea.Width

        Dim yMax As Integer = secondMonitor.WorkingArea.Height

        Dim xDistance As Integer = 10

        Dim yDistance As Integer = 10

        Dim showLocation As New Point

        ' In the right half, the preview goes left of the cursor, e.g. width 1920 and X 1500 give
        ' 1500 - 960 - 10 = 530, so its 960-pixel width ends at 1490.
        If curPos.X > xMax / 2 Then

            showLocation.X = curPos.X - xMax / 2 - xDistance

        Else

            showLocation.X = curPos.X + xDistance

        End If
        If curPos.Y > yMax / 2 Then

            showLocation.Y = curPos.Y - yMax / 2 - yDistance

        Else

            showLocation.Y = curPos.Y + yDistance

        End If

        ShowPic(obj, showLocation, xMax / 2, yMax / 2)

    End Sub

    ''' <summary>
    ''' 恢复各个组件为查询条件
    ''' </summary>
    ''' <remarks></remarks>
#Region "恢复各个组件为查询条件"
    ''' <summary>
    ''' Sets single- or multi-select chrome, runs the list query, and hands the recordset to
    ''' InitDisplayLayout.
    ''' </summary>
    Private Sub InitCmpt()
        DisplayHeader = False
        Me.ControlBox = False
        ' In single selection there is no OK button: a click or Enter ends the choice.
        If Not mMultiSelect Then
            Me.OkButton.Visible = False
            ' 优化：需要缩小宽度
            Me.txtFilter.Width = Me.grd.Width
        End If

        Dim totalRecords As Integer
        ' Runs the list query with the login role and session token; a Nothing result raises the
        ' repository's error, which Load's Trap reports.
        mRecordset = mListRepo.Execute(mList, totalRecords, 0, 1, Nothing, Nothing, "", "", Nothing, mRtId, mKK, "")
        If mRecordset Is Nothing Then
            Err.Raise(mListRepo.ErrNumber, , mListRepo.ErrDescription)
        End If

        InitDisplayLayout()

    End Sub
#End Region


#Region "事件"
    Private Sub grd_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs)

        If e.KeyCode = Keys.Enter Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Runs for every KeyDown of the grid and records whether the pressed key is Shift or Ctrl.
    ''' </summary>
    Private Sub grd_ModifierKeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles grd.KeyDown

        isShiftDown = e.KeyCode = Keys.ShiftKey
        ' Any key other than Shift or Ctrl clears both flags.
        isCtrlDown = e.KeyCode = Keys.ControlKey

    End Sub

    ''' <summary>
    ''' Releasing any key clears both flags.
    ''' </summary>
    Private Sub grd_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles grd.KeyUp
        isShiftDown = False
        isCtrlDown = False
    End Sub

    ''' <summary>
    ''' Enter (character 13) confirms the current selection in either mode.
    ''' </summary>
    Private Sub grd_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles grd.KeyPress
        If e.KeyChar <> Chr(13) Then Exit Sub

        GetCurrSelectRecords()
    End Sub

    Private Sub grd_CellMouseDown(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grd.CellMouseDown
        mMouseDownRow = e.RowIndex
    End Sub

    Private Sub frmRun_ListDropdown_Resize(sender As System.Object, e As System.EventArgs) Handles MyBase.Resize
        Me.txtFilter.Refresh()
    End Sub

    ''' <summary>
    ''' Multi-selection only: keeps _curSelectedDataTables in step with the checkbox in column 0.
    ''' </summary>
    Private Sub grd_CellValueChanged(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellValueChanged
        If Me.mMultiSelect = False Then Exit Sub
        If e.ColumnIndex <> 0 Then Exit Sub

        ' The grid is bound to dViewData, so the grid row index is the view index even under a
        ' filter; the DataRow is stored because it stays the same when the filter changes.
        Dim drv = Me.dViewData(e.RowIndex)
        Dim dr = drv.Row

        If Me.grd.Checked(e.RowIndex) Then

            ' The Contains checks keep each DataRow in the list at most once.
            If Not _curSelectedDataTables.Contains(dr) Then
                _curSelectedDataTables.Add(dr)
            End If
        Else
            If _curSelectedDataTables.Contains(dr) Then
                _curSelectedDataTables.Remove(dr)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies checkbox changes to the selected rows after a click or drag outside the checkbox
    ''' column.
    ''' </summary>
    Private Sub grd_CellMouseUp(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grd.CellMouseUp
        If Me.mMultiSelect = False Then Exit Sub

        If mMouseDownRow < 0 Then Exit Sub

        ' Clicks in the checkbox column are left to the checkbox itself.
        If e.ColumnIndex = 0 Then Return

        ' Determines row state change from current row checkbox state.
        Dim lastCheckState As Boolean
        Const NUM_HEADR_COLMNS As Integer = 0

        For i As Integer = NUM_HEADR_COLMNS To grd.RowCount - 1

            If grd.Rows(i).Selected Then

                lastCheckState = False

                ' A plain click released on the row where it started toggles each selected row.
                ' After a drag, or with Shift or Ctrl held, selected rows are only checked, never
                ' unchecked.
                If mMouseDownRow = e.RowIndex AndAlso Not isShiftDown AndAlso Not isCtrlDown Then

                    ' EditedFormattedValue reads the check state including any edit not yet
                    ' committed.
                    If Not grd.EditedFormattedValue(i, 0) Then
                        grd.Checked(i) = True
                    Else
                        grd.Checked(i) = False
                    End If

                    lastCheckState = True
                Else
                    If Not grd.EditedFormattedValue(i, 0) Then
                        grd.Checked(i) = True
                        lastCheckState = True
                    End If
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' 解析表达式
    ''' 例如 "A" like '%1180%' or "E" like '%1180%'
    ''' </summary>
    ''' <param name="v">用于过滤的字符串</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ResolveSpec(v As String) As String

        ' ORs one condition per searchable column into a RowFilter; with no columns or no text it
        ' returns an empty filter, which shows every row.
        If Me.dicIsNumCol.Count = 0 Then
            Return ""
        End If

        If String.IsNullOrEmpty(v) Then
            Return ""
        End If

        Const EXP As String = " or "

        Dim status As String = ""
        Dim isNumeric As CESEnum_BaseType
        Dim colName As String

        For Each colName In Me.dicIsNumCol.Keys

            isNumeric = Me.dicIsNumCol.Item(colName)

            ' Number columns get an exact comparison, and only when the text parses as a plain
            ' invariant-culture number; e.g. "12" over number column Qty and text column Name
            ' gives "[Qty] = 12 or [Name] like '%12%'", while "abc" drops Qty.
            If isNumeric = CESEnum_BaseType.Number Then

                If Not Double.TryParse(v, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, 0) Then
                    Continue For
                Else
                    PubFunc.AppItemToList(String.Format("[{0}] = {1}", colName, v), status, EXP, False)
                End If

                Continue For
            End If

            ' Time columns are turned into text, with null as empty, before the LIKE match, so
            ' part of a date's text can match.
            If isNumeric = CESEnum_BaseType.Time Then
                '对于布尔型，不要使用New System.String，这样会将类型转换成String类型在判断时就出错了：例如值为False是判断是True，而判断值为0时变成False，结果和数据库一致
                PubFunc.AppItemToList(String.Format("ISNULL(CONVERT([{0}],'System.String'),'') like '%{1}%'", colName, v), status, EXP, False)
            Else
                ' All other types use a plain contains match.
                PubFunc.AppItemToList(String.Format("[{0}] like '%{1}%'", colName, v), status, EXP, False)
            End If

        Next

        Return status

    End Function

    ''' <summary>
    ''' 按模糊查询的规则，根据用户在textbox中的输入，来过滤grd
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
#Region "按模糊查询的规则，根据用户在textbox中的输入，来过滤grd"
    Private Sub txtFilter_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtFilter.TextChanged
        ' Escapes the text for RowFilter: quotes are doubled, and [, ], * and % are wrapped in
        ' brackets so LIKE treats them literally, e.g. 50% becomes 50[%].
        Dim v As String = Me.txtFilter.Text.Replace("'", "''").Replace("[", "[[]").Replace("]", "[]]").Replace("*", "[*]").Replace("%", "[%]")

        Me.dViewData.RowFilter = ResolveSpec(v)

        Me.txtFilter.Refresh()

        ' In multi-selection, rows still held in _curSelectedDataTables are checked again after
        ' the filter changes, matching each grid row to its DataRow through dViewData.
        If Not mMultiSelect Then
            Exit Sub
        End If

        If _curSelectedDataTables.Count = 0 Then Exit Sub

        For i As Integer = 0 To Me.grd.RowCount - 1

            If _curSelectedDataTables.Contains(Me.dViewData.Item(i).Row) Then
                Me.grd.Checked(i) = True
            End If

        Next
    End Sub
#End Region

    ''' <summary>
    ''' 加载列的格式
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadColFormat()

        ' Fills _colFormat from the run-time table fields mapped to the list's data table. It
        ' takes every field flagged DFApplyToStdList that has a DataFormat.
        Dim rtRpt As ESRtTable
        Dim rtRptFld As ESRtField
        Dim listfld As CESType_ListFld

        Dim rtRptRpo As ESRtTableRepo
        Dim con As ESDBTableRepo = New ESDBTableRepo()

        With con
            .Connect(AppState.ConnState, "", "")
        End With

        Dim mapByRtIds = con.GetOne(mList.Ds.DtId, False, True, False).MapByRtIds

        ' With no mapping or no tables, no formats are loaded and the grid uses its defaults.
        If String.IsNullOrEmpty(mapByRtIds) Then
            Exit Sub
        End If

        Dim filter As CESType_FilterRtTable = New CESType_FilterRtTable
        filter.CreatedOnly = True
        filter.RtId = mapByRtIds

        'From DS相关的表定义
        rtRptRpo = New ESRtTableRepo
        rtRptRpo.Connect(AppState.ConnState, "", "")
        Dim tables As ESRtTables = rtRptRpo.GetAll(filter, True, False, False, False)
        If tables.Count = 0 Then

            Exit Sub
        End If

        For Each rtRpt In tables
            ' Only tables of the list's own data table contribute formats.
            If rtRpt.DtId <> mList.Ds.DtId Then
                Continue For
            End If
            For Each rtRptFld In rtRpt.Fields
                If Not rtRptFld.DFApplyToStdList Then
                    Continue For
                End If
                If String.IsNullOrEmpty(rtRptFld.DataFormat) Then
                    Continue For
                End If

                ' Fields are matched to list fields by BaseFldId as a string key; unmatched fields
                ' are skipped, and the first format for each display name wins.
                listfld = mList.ListFld(rtRptFld.BaseFldId.ToString)
                If listfld Is Nothing Then
                    Continue For
                End If
                If Me._colFormat.ContainsKey(listfld.DispName) Then
                    Continue For
                End If
                _colFormat.Add(listfld.DispName, rtRptFld.DataFormat)
            Next
        Next
    End Sub

    ''' <summary>
    '''  前台有回车或关闭事件时，或者设定了标志可变化自动返回 时才返回
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
#Region "按钮确定事件"
    ''' <summary>
    ''' Only reachable in multi-selection, where the OK button stays visible.
    ''' </summary>
    Private Sub OkButton_Click(sender As System.Object, e As System.EventArgs) Handles OkButton.Click
        GetCurrSelectRecords()
    End Sub
#End Region

#Region "设置让某行变换背景色"
    ''' <summary>
    ''' In single selection, the row under the mouse takes the selection back color, and leaving
    ''' restores the grid's normal back color.
    ''' </summary>
    Private Sub grd_CellMouseEnterHighlight(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs)
        Me.grd.Rows(e.RowIndex).DefaultCellStyle.BackColor = Me.grd.DefaultCellStyle.SelectionBackColor
    End Sub

    Private Sub grd_CellMouseLeaveHighlight(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs)
        Me.grd.Rows(e.RowIndex).DefaultCellStyle.BackColor = Me.grd.DefaultCellStyle.BackColor
    End Sub
#End Region
#End Region
End Class
End Namespace
