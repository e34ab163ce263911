' Loads a cell-description XML for one worksheet and turns it into rows of the designer grid
' `grd`, one row per cell range, with its address, a derived name, a default data domain and, in
' map mode, a matching database field. `InterpretCells` must run first, because it fills `m_oRoot`
' and `m_iSheetId`, which the `ShowNewFlds*` methods and `InitTables` read. `ShowNewFlds` then
' picks a by-row, by-column, cross or simple layout from `m_iStyle` and the option buttons. Each
' filled row is passed to `SetDftDataType_` and then `MapFields_`, so a mapped field overrides the
' guessed domain. `Option Compare Text` makes every `=` string comparison here case-insensitive.
Option Compare Text

Imports Ocx11.MyCommon
Imports gZipLib = ICSharpCode.SharpZipLib.Zip

Partial Friend Class frmDgn_Table_1
    Inherits BaseDialogForm

    ''' <summary>
    ''' Rebuilds all grid columns for either plain mode or map mode; the column positions written
    ''' later by `grd.Text` and `SetDropDown` depend on the order of these `AddCol` calls.
    ''' </summary>
    Private Sub InitGrid(ByVal map As Boolean)
        With grd
            ' In map mode only one row at a time can be checked.
            .ChkMultiSelect = Not map
            .AllowDrop = True

            .ClearCols()
            .AddCol(ResourceControl.LoadResString(STR_Position), 60)
            If Not map Then
                .AddCol(ResourceControl.LoadResString(STR_Source), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.ES_TextBox_Disabled)
                ' Zero-width columns keep values for later use without showing them.
                .AddCol(ResourceControl.LoadResString(STR_SrcHidden), 0)
                .AddCol(ResourceControl.LoadResString(STR_TableMapped), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.ES_CbList_Free)
                .AddCol(ResourceControl.LoadResString(STR_CellDBFieldHidden), 0)
            Else
                .AddCol(ResourceControl.LoadResString(STR_CellDBFieldMapped), 120)
                .AddCol(ResourceControl.LoadResString(STR_SourceMapped), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.ES_CbList_Free)
                .AddCol(ResourceControl.LoadResString(STR_SrcHidden), 0)
                .AddCol(ResourceControl.LoadResString(STR_TableMapped), 120)
            End If
            .AddCol(ResourceControl.LoadResString(STR_DataType), 60, Ocx11.MyGrid.CESEnum_GridColEditStyle.ES_TextBox_ReadOnly)
            ' The Top N column is present in both modes but given zero width in map mode.
            .AddCol(ResourceControl.LoadResString(STR_DomainTopN, "Top N Word Selection"), IIf(map, 0, 90), Ocx11.MyGrid.CESEnum_GridColEditStyle.ES_TextBox_ReadOnly)
            .AddCol(ResourceControl.LoadResString(STR_FieldComment), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.ES_CbList_Free)
            .AddCol("DomainId", 0)
            .AddCol("BaseType", 0)
            .AddCol("", 0)
            .AddCol("", 0)

            ''OCX有一个bug,还没搞清楚原因:将行数先置为0
            .RowCount = 0
        End With

        ' The free drop-down on column 4 is only given in plain mode, while column 8 gets its list
        ' in both modes.
        If Not map Then
            grd.SetDropDown(4, m_arrDD)
        End If

        grd.SetDropDown(8, m_arrStds)
    End Sub

    ''' <summary>
    ''' Parses `m_sCells` into `m_oXml` and keeps its document element in `m_oRoot` for every later
    ''' reader in this file.
    ''' </summary>
    Private Sub InterpretCells(Optional ByVal shift As Integer = 0)
        On Error GoTo ErrHand

        m_oXml.LoadXml(m_sCells)
        m_oRoot = m_oXml.DocumentElement()
        ' `CInt` raises on a missing or non-numeric `SheetId`; control then jumps to `ErrHand`,
        ' and both text boxes keep their old text.
        m_iSheetId = CInt(m_oRoot.GetAttribute("SheetId"))
        Dim sRng As String
        sRng = m_oRoot.GetAttribute("FirstCell")
        ' The same first-cell address is shown in both text boxes.
        _txtCells_0.Text = sRng
        _txtCells_1.Text = sRng
        Exit Sub
ErrHand:
        EchoError(Err.Number, Err.Description, "frmDgn_Table.InterpretCells", True, 0)
    End Sub

    ''' <summary>
    ''' Branch order matters: a cross table in add mode is first sent to the by-row or by-column
    ''' filler by its header-mark option, and only the remaining cross case reaches
    ''' `ShowNewFlds_Cross`.
    ''' </summary>
    Private Sub ShowNewFlds(Optional ByRef shift As Integer = 0)
        On Error GoTo ErrHand

        If m_iStyle = CESEnum_TabStyle.simple Then
            '设定了命名属性，用新增且只从新增
            ShowNewFlds_1(m_sSimpleNaming, shift)

        ElseIf m_iStyle = CESEnum_TabStyle.byRow Or _
            (m_iStyle = CESEnum_TabStyle.cross And optAdd.Checked _
             And _optHeadMark_0.Checked) Then
            '按行
            ShowNewFlds_ByRow(CShort(_txtRowNum_0.Text), shift)

        ElseIf m_iStyle = CESEnum_TabStyle.byCol Or _
            (m_iStyle = CESEnum_TabStyle.cross And optAdd.Checked _
             And _optHeadMark_1.Checked) Then
            '按列
            ShowNewFlds_ByCol(CShort(_txtColNum_0.Text), shift)

        ElseIf m_iStyle = CESEnum_TabStyle.cross Then
            ' `CShort` raises on empty or non-numeric text; the handler reports it and leaves the
            ' grid unchanged.
            ShowNewFlds_Cross(CShort(_txtRowNum_1.Text), CShort(_txtColNum_1.Text), shift)
        End If

ExitSub:
        Exit Sub
ErrHand:
        EchoError(Err.Number, Err.Description, "frmDgn_Table.ShowNewFlds", True, 0)
        ' `Resume` clears the error state before leaving, so the form keeps running after the
        ' message.
        Resume ExitSub
    End Sub

    '10.4.6
    Private Sub ShowNewFlds_1(ByVal naming As String, Optional ByRef shift As Integer = 0)
        ' `shift` is the first grid row to write; for example, `shift` 3 with 4 child cells sets
        ' `RowCount` to 7 and fills rows 3 to 6, leaving rows 0 to 2 untouched.
        Dim oNode As System.Xml.XmlElement = m_oRoot.SelectSingleNode("Cell")
        Dim iCnt As Integer = oNode.ChildNodes.Count
        grd.RowCount = iCnt + shift
        Dim oChild As System.Xml.XmlElement
        Dim sRng As String, sName As String
        For i As Integer = 0 To iCnt - 1
            oChild = CType(oNode.ChildNodes.Item(i), System.Xml.XmlElement)
            sRng = oChild.GetAttribute("Rng")
            If naming = "" Then
                sName = ""
            Else
                ' The name comes from the attribute whose name is held in `naming`, so the chosen
                ' naming property decides what appears in column 2.
                sName = PureString(oChild.GetAttribute(naming), "")
            End If
            grd.Text(i + shift, 1) = sRng
            grd.Text(i + shift, 2) = sName
            SetDftDataType_(i + shift)
            MapFields_(i + shift, sName)
        Next

        ' Selects the last row just written (row 6 in the example above) before the buttons are
        ' refreshed.
        grd.SelectedRow(iCnt + shift - 1)
        RefreshState()
    End Sub


    ''' <summary>
    ''' Guesses a data domain for a row from its cell name; it does nothing if no domains are
    ''' loaded, the name is empty, or column 4 already holds a value, so a user's choice is never
    ''' overwritten.
    ''' </summary>
    Private Sub SetDftDataType_(ByVal row As Integer)
        If (m_oDDs.Count = 0) Then
            Exit Sub
        End If
        Dim sCellName As String
        sCellName = CStr(grd.Text(row, 2))
        If sCellName = "" Then Exit Sub
        If CStr(grd.Text(row, 4)) = "" Then

            Dim iCnt As Integer
            Dim arrWrd() As String, bMatched As Boolean, oDD As ESDataDomain = Nothing
            Dim sPat As String, i As Integer, j As Integer, k As Integer
            iCnt = m_oDDs.Count
            For i = 0 To iCnt - 1
                oDD = m_oDDs.Item(i)
                With oDD
                    sPat = .MatchPattern
                End With

                If sPat <> "" Then
                    ' Each domain's match pattern may hold several words joined by `ESKeySpliter`,
                    ' and any one of them is enough for a match.
                    arrWrd = Split(sPat, ESKeySpliter)
                    k = UBound(arrWrd)
                    For j = 0 To k
                        ' Substring test ignoring case: a word "price" matches the cell name
                        ' "UnitPrice". The first domain in list order that matches wins.
                        If InStr(1, sCellName, arrWrd(j), CompareMethod.Text) > 0 Then

                            '如果单元格中包含了匹配模式，则匹配
                            bMatched = True
                            Exit For
                        End If
                    Next
                End If
                If bMatched Then Exit For
            Next

            ' Without a match the first domain in `m_oDDs` becomes the default, so every named row
            ' gets some type.
            If Not bMatched Then
                oDD = m_oDDs.Item(0)
            End If

            grd.Text(row, 4) = oDD.Name
            grd.Text(row, 9) = CStr(oDD.BaseType)
            grd.Text(row, 5) = oDD.InnerType
        End If
    End Sub

    ''' <summary>
    ''' In map mode, copies the database field whose name equals the row's name into the row,
    ''' overwriting the domain values `SetDftDataType_` just wrote in columns 4, 5 and 9.
    ''' </summary>
    Private Sub MapFields_(ByVal rowIndex As Integer, ByVal name As String)
        If optMap.Checked Then
            If String.IsNullOrEmpty(name) Then
                Exit Sub
            End If

            Dim i As Integer
            For i = 0 To m_oDbt.Fields.Count - 1
                Dim oFd As ESDBField = m_oDbt.Fields.Item(i)
                ' The comparison is case-insensitive under `Option Compare Text`; the search stops
                ' at the first field that matches.
                If oFd.Name = name Then
                    grd.Text(rowIndex, 11) = oFd.RealName
                    grd.Text(rowIndex, 3) = oFd.Name
                    grd.Text(rowIndex, 4) = oFd.DataType
                    grd.Text(rowIndex, 5) = oFd.InnerType
                    grd.Text(rowIndex, 9) = CStr(oFd.BaseType)
                    Return
                End If
            Next

        End If

    End Sub


    ''' <summary>
    ''' Fills one grid row per child of the `Cell` element, naming each from its `Name` list cut to
    ''' the first `topn` entries.
    ''' </summary>
    Private Sub ShowNewFlds_ByRow(ByVal topn As Integer, Optional ByRef shift As Integer = 0)
        Dim iCnt As Integer
        Dim i As Integer, sName As String, iSrc As Integer, sRng As String
        Dim oNode As System.Xml.XmlElement
        Dim oChild As System.Xml.XmlElement

        oNode = m_oRoot.SelectSingleNode("Cell")
        iCnt = oNode.ChildNodes.Count

        grd.RowCount = iCnt + shift

        For i = 0 To iCnt - 1
            oChild = CType(oNode.ChildNodes.Item(i), System.Xml.XmlElement)
            sRng = oChild.GetAttribute("Rng")
            sName = PureString(TopNinList(oChild.GetAttribute("Name"), topn), "")
            iSrc = i + shift

            ' For cross tables column 12 marks the row as a row header (1), as opposed to a column
            ' header (2) or the top-left cell (0).
            If m_iStyle = CESEnum_TabStyle.cross Then grd.Text(iSrc, 12) = 1

            grd.Text(iSrc, 1) = sRng
            '20080220单元格应该显示标题内的所有单元格
            grd.Text(iSrc, 2) = sName


            '设定默认数据类型
            SetDftDataType_(iSrc)
            MapFields_(iSrc, sName)
        Next
    End Sub

    ''' <summary>
    ''' Same as the by-row filler but uses `leftn` entries and marks cross rows with 2; `iSrc` is
    ''' one past the target row, so `iSrc - 1` is row `i + shift`.
    ''' </summary>
    Private Sub ShowNewFlds_ByCol(ByVal leftn As Integer, Optional ByRef shift As Short = 0)
        Dim iCnt As Integer
        Dim i As Integer, sName As String, iSrc As Integer, sRng As String
        Dim oNode As System.Xml.XmlElement
        Dim oChild As System.Xml.XmlElement

        oNode = m_oRoot.SelectSingleNode("Cell")
        iCnt = oNode.ChildNodes.Count

        grd.RowCount = iCnt + shift

        For i = 0 To iCnt - 1
            oChild = CType(oNode.ChildNodes.Item(i), System.Xml.XmlElement)
            sRng = oChild.GetAttribute("Rng")
            sName = PureString(TopNinList(oChild.GetAttribute("Name"), leftn), "")
            iSrc = i + 1 + shift

            If m_iStyle = CESEnum_TabStyle.cross Then grd.Text(iSrc - 1, 12) = 2

            grd.Text(iSrc - 1, 1) = sRng
            '20080220单元格应该显示标题内的所有单元格
            grd.Text(iSrc - 1, 2) = sName

            '设定默认数据类型
            SetDftDataType_(iSrc - 1)
            MapFields_(iSrc - 1, sName)
        Next
    End Sub


    ''' <summary>
    ''' Appends, after row `shift - 1`, one row per left header column, one per top header row and a
    ''' final row for the top-left block, all computed from the `Row1`/`Col1`/`Row2`/`Col2` bounds
    ''' of the `Cell` element.
    ''' </summary>
    Private Sub ShowNewFlds_Cross(ByVal topn As Integer, ByVal leftn As Integer, Optional ByRef shift As Integer = 0)
        Dim oNode As System.Xml.XmlElement
        oNode = m_oRoot.SelectSingleNode("Cell")

        Dim i As Integer, sRng As String
        Dim iRow1 As Integer, iCol1 As Integer, iRow2 As Integer, iCol2 As Integer
        With oNode
            iRow1 = CInt(.GetAttribute("Row1"))
            iCol1 = CInt(.GetAttribute("Col1"))
            iRow2 = CInt(.GetAttribute("Row2"))
            iCol2 = CInt(.GetAttribute("Col2"))
        End With

        Dim iRow As Integer, iCol As Integer, iCount As Integer
        Dim iRowB As Integer, iColB As Integer, iGrdRow As Integer

        ''shift：是修改状态下该单元格所在的起始行。因为要删除原有新增的行，此时grd.rowcount
        ''已经包含了所有新增加的数据单元格
        grd.RowCount = shift + topn + leftn + 1
        iGrdRow = shift - 1
        ' The count is clamped so no column index drops below 1: with `Col1` 5 and `leftn` 6 only
        ' 4 columns are used.
        If iCol1 - leftn > 0 Then
            iCount = leftn
        Else
            iCount = iCol1 - 1
        End If
        grd.RowCount = shift + iCount
        '前面左列的单元格
        iRow = iRow1
        iRowB = iRow2
        For i = 1 To iCount
            ' With `Col1` 5 and a count of 2, i = 1 and 2 give columns 3 and 4, each spanning
            ' `Row1` to `Row2`.
            iCol = iCol1 - iCount + i - 1
            sRng = XlFunc.RngAddress(iRow, iCol, iRowB, iCol)
            iGrdRow += 1
            grd.Text(iGrdRow, 1) = sRng
            grd.Text(iGrdRow, 2) = ResourceControl.LoadResString(STR_Leftn) & CStr(i)
            grd.Text(iGrdRow, 12) = 1 '20071221
            SetDftDataType_(iGrdRow)
        Next

        '前面上行的单元格
        If iRow1 - topn > 0 Then
            iCount = topn
        Else
            iCount = iRow1 - 1
        End If
        grd.RowCount += iCount

        iCol = iCol1
        iColB = iCol2
        For i = 1 To iCount
            ' With `Row1` 3 and `topn` 5 the count is clamped to 2, giving rows 1 and 2, each
            ' spanning `Col1` to `Col2`.
            iRow = iRow1 - iCount + i - 1
            sRng = XlFunc.RngAddress(iRow, iCol, iRow, iColB)
            iGrdRow += 1
            grd.Text(iGrdRow, 1) = sRng
            grd.Text(iGrdRow, 2) = ResourceControl.LoadResString(STR_Uptopn) & CStr(i)
            grd.Text(iGrdRow, 12) = 2
            SetDftDataType_(iGrdRow)
        Next

        '左上角
        grd.RowCount += 1
        ' The last row takes the `Cell` element's own `Rng` address and is marked 0 in column 12.
        iGrdRow += 1
        grd.Text(iGrdRow, 1) = oNode.GetAttribute("Rng")
        grd.Text(iGrdRow, 2) = ResourceControl.LoadResString(STR_TopLeft)
        grd.Text(iGrdRow, 12) = 0
        SetDftDataType_(iGrdRow)
    End Sub

    ''' <summary>
    ''' Splits `list` on `spliter` and joins the first `num` words in reverse order with no
    ''' separator: "A,B,C" with `num` 2 gives "BA", and with `num` 5 gives "CBA".
    ''' </summary>
    Private Function TopNinList(ByVal list As String, ByRef num As Integer, Optional ByRef spliter As String = ",") As String
        Dim oWds() As String, i As Integer, sWd As String
        Dim iCnt As Integer

        If list = "" Then
            TopNinList = ""
            Exit Function
        End If

        oWds = Split(list, spliter)
        iCnt = UBound(oWds)
        ' When `num` is 0 or less, `iCnt` becomes negative, so the loop does not run and the
        ' result is empty.
        If num - 1 < iCnt Then iCnt = num - 1
        sWd = ""
        For i = iCnt To 0 Step -1
            sWd = sWd & oWds(i)
        Next
        TopNinList = sWd
    End Function

    ''' <summary>
    ''' Returns the cell's range and, when a naming attribute is set, that attribute's value through
    ''' the `ByRef` arguments.
    ''' </summary>
    Private Sub GetCellInfo(ByRef cellNode As System.Xml.XmlElement, ByRef rng As String, ByRef name As String)
        Dim sName As String

        rng = cellNode.GetAttribute("Rng")
        If m_sSimpleNaming = "" Then
            name = ""
        Else
            sName = cellNode.GetAttribute(m_sSimpleNaming)
            name = sName
        End If
    End Sub


    ''' <summary>
    ''' `i` is one-based over the root's child nodes; a null direction or a missing node yields an
    ''' empty result.
    ''' </summary>
    Private Function NeighbourCell_(ByVal i As Integer, ByRef direct As Integer) As String
        Dim oNode As System.Xml.XmlElement
        Dim sName As String

        If direct = CESEnum_DirectionEnum.ES_NullCell Then
            NeighbourCell_ = ""
            Exit Function
        End If

        ' Errors stay suppressed to the end of the function, so a failed cast leaves `oNode` as
        ' `Nothing` and the function returns empty.
        On Error Resume Next
        oNode = CType(m_oRoot.ChildNodes.Item(i - 1), System.Xml.XmlElement)
        If oNode Is Nothing Then
            NeighbourCell_ = ""
            Exit Function
        End If
        Dim sAttr As String

        sAttr = NameAttr_(direct)
        sName = oNode.GetAttribute(sAttr)
        NeighbourCell_ = sName
    End Function

    ''' <summary>
    ''' Returns an empty string whatever direction is passed.
    ''' </summary>
    Private Function NameAttr_(ByVal direct As CESEnum_DirectionEnum) As String
        Dim sName As String

        sName = ""

        NameAttr_ = sName
    End Function

    ''' <summary>
    ''' Loads the report tables stored for this form's `m_sRtId` and sheet into `cboRTTab`, keeping
    ''' only those of the given style, and loads mappable database tables into `cboTab`.
    ''' </summary>
    Private Sub InitTables(ByVal tabStyle As CESEnum_TabStyle)
        Dim i As Integer, iCnt As Integer
        Dim oOpt As New CESType_FilterRtTable
        With oOpt
            .RtId = m_sRtId
            ' `m_iSheetId` is set by `InterpretCells`, which therefore has to run before this
            ' method.
            .SheetId = m_iSheetId
        End With

        m_oRepo.Connect(g_newConnState, "", "")
        m_oXlTabs = m_oRepo.GetAll(oOpt, True, False)

        If cboRTTab.Items.Count > 0 Then
            cboRTTab.Clear()
        End If

        iCnt = m_oXlTabs.Count
        For i = 0 To iCnt - 1
            Dim oTab As ESRtTable = m_oXlTabs.Item(i)

            If oTab.Style = tabStyle Then
                cboRTTab.AddItem(oTab.Name, "", True)
            End If
        Next

        ' Add mode is only offered when a table of this style exists.
        optAdd.Enabled = (cboRTTab.Items.Count > 0)

        cboTab.Clear()
        m_oDbTabs = SimpleQry.GetTablesForDesigner(g_newConnState.loginInfo.userId, False, False, True)

        iCnt = m_oDbTabs.Count
        For i = 0 To iCnt - 1
            Dim oDb As ESDBTable = m_oDbTabs.Item(i)
            '仅添加可做映射的表
            If oDb.CanMap Then
                ' Each item is added with the table id and the table name as its two values.
                cboTab.AddItem(oDb.Id, oDb.Name, True)
            End If
        Next

        ' Map mode is only offered when at least one mappable table exists.
        optMap.Enabled = (cboTab.Items.Count > 0)
    End Sub

    ''' <summary>
    ''' Keeps the Delete button and other controls in step with the current row; errors are reported
    ''' under the form's caption.
    ''' </summary>
    Private Sub grd_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grd.SelectionChanged
        On Error GoTo ErrHand

        cmdDelete.Enabled = CanDelete(grd.CurrentRowIndex)
        RefreshState()

        Exit Sub
ErrHand:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub
End Class
