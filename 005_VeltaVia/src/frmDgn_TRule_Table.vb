' Dialog for choosing the tables a rule uses and the join conditions between them. The caller
' seeds it through a ShowAndReturn overload, and Load turns the incoming delimited strings and
' join XML back into grid rows. The user then moves tables between the available grid grdNtables
' and the chosen grid grdYtables and edits join rows in grd. Selecting a node in the tree tv
' refills grdNtables through ShowTables, which hides tables already chosen or excluded, and each
' move between the two grids is followed by GrdCol so the table drop-downs of grd match
' grdYtables. On OK, Valid checks the join rows and cmdOk_Click writes the chosen tables back as
' delimited strings and the joins as a Joins XML fragment, while Option Compare Text makes every
' string =, <> and Select Case comparison here case-insensitive.
Option Compare Text

Imports ESDM
Imports ESDM.RealClass
Imports Ocx11

''' <summary>
''' The ShowAndReturn overloads shadow the base ones and write their ByRef arguments back only when
''' the dialog closes with OK, so a cancelled dialog leaves the caller's values untouched.
''' </summary>
Friend Class frmDgn_TRule_Table
    Inherits BaseDialogForm

    ''' <summary>
    ''' Column indices of grd as passed to Text and SetRow; InitGrid adds the columns in exactly
    ''' this order, so renumbering here must be matched there and in cmdOk_Click, Valid and the cell
    ''' handlers that test raw numbers 1, 2, 4 and 5.
    ''' </summary>
    Private Enum CESEnum_GrdCol
        GrdColT1 = 1
        GrdColF1 = 2
        GrdColOP = 3
        GrdColT2 = 4
        GrdColF2 = 5

        ''' <summary>
        ''' Hidden zero-width columns holding 0 or 1 for whether the left or right table was found
        ''' among the ordinary tables (0) or not (1); they are written by SelectedIndexChanged and
        ''' serialized as IsCax and IsCax2.
        ''' </summary>
        GrdColT1Type = 6
        GrdColT2Type = 7
    End Enum

    ''' <summary>
    ''' Semicolon-separated display names of chosen ordinary tables; read by InitShowGrd and rebuilt
    ''' by cmdOk_Click.
    ''' </summary>
    Private m_sSelectedDS As String
    ''' <summary>
    ''' Comma-separated RealName values of chosen CAX tables, looked up in m_oCAXTables by
    ''' InitShowGrd.
    ''' </summary>
    Private m_sSelectedCAXDS As String
    ''' <summary>
    ''' Comma-separated display names of the same CAX tables, in the same order as m_sSelectedCAXDS
    ''' because cmdOk_Click appends both from the same row.
    ''' </summary>
    Private m_sSelectedCAXDts As String
    ''' <summary>
    ''' Zero means no CAX source: Load then creates an empty m_oCAXTables instead of querying one.
    ''' </summary>
    Private m_iCaxType As Integer

    ''' <summary>
    ''' Join definition as a Joins XML fragment, or an empty string when there are no joins; parsed
    ''' by InitGrid and rebuilt by cmdOk_Click.
    ''' </summary>
    Private m_sJoin As String
    ''' <summary>
    ''' Ordinary tables for the current user, loaded once in Load; ShowTables filters it and
    ''' GetTable caches field lists on its entries.
    ''' </summary>
    Private m_oDbTables As ESDBTables

    Private m_oCAXTables As ESDBTables

    ''' <summary>
    ''' Comma-separated Id values of every designer menu item except m_sExceptRtId, gathered by
    ''' InitTree and intersected with each table's MapByRtIds in ShowTables.
    ''' </summary>
    Private m_sRtIds As String
    Private m_oMenu As New cMenus
    Private m_oFld As DataGridViewComboBoxEditingControl
    ''' <summary>
    ''' Text of the table cell captured by grd_CellClick, so grd_SelectedIndexChanged can tell
    ''' whether the chosen table really changed before clearing its field.
    ''' </summary>
    Private m_sCellText As String

    ''' <summary>
    ''' Numeric suffixes appended to node-key prefixes in tv; tv_AfterSelect recognises the fixed
    ''' top-level nodes by prefix plus this number.
    ''' </summary>
    Private Enum CESEnum_TreeNode
        NodOtherUnderTmp = 0 ''其他业务分类(在临时分类下的调用)
        NodAll = 1 ''所有表/视图
        NodOuter = 2
        NodSys = 3
        NodIndep = 4
        NodTmp = 5
        NodView = 6
        NodCax = 7
    End Enum

    ''' <summary>
    ''' Columns shared by grdNtables and grdYtables: display name, 0/1 CAX flag, and RealName, which
    ''' holds the table Id for ordinary tables and RealName for CAX tables.
    ''' </summary>
    Private Enum CESEnum_grdTablesCol
        DispName = 1
        IsCax = 2
        RealName = 3

    End Enum

    ''' <summary>
    ''' A selected tree node's name split by tv_AfterSelect into the part before the separator and
    ''' the part after it.
    ''' </summary>
    Private Structure stateSet
        Dim NodeType As String
        Dim ItemKey As String
    End Structure

    Private m_oState As stateSet
    ''' <summary>
    ''' Menu Id whose tables are hidden from the available list; an empty value disables the
    ''' exclusion.
    ''' </summary>
    Private m_sExceptRtId As String
    ''' <summary>
    ''' Semicolon-separated DtId values of the tables mapped to m_sExceptRtId, filled in Load and
    ''' appended to the exclusion list in ShowTables.
    ''' </summary>
    Private m_sExceptDtIds As String = ""

    ''' <summary>
    ''' Fields must be set before ShowDialog because the Load handler reads them to rebuild
    ''' grdYtables and grd.
    ''' </summary>
    Public Shadows Function ShowAndReturn(ByRef selectedDS As String, ByRef _
    join As String, ByRef caxType As Integer, ByRef _
    selectedCAXDS As String, ByRef selectedCAXDts As String, Optional exceptRtId As String = "") As DialogResult

        Me.m_sSelectedDS = selectedDS
        Me.m_sSelectedCAXDS = selectedCAXDS
        Me.m_sSelectedCAXDts = selectedCAXDts
        Me.m_iCaxType = caxType

        Me.m_sJoin = join

        Me.m_sExceptRtId = exceptRtId
        Dim res As DialogResult = Me.ShowDialog()
        If (res = System.Windows.Forms.DialogResult.OK) Then

            selectedDS = Me.m_sSelectedDS
            selectedCAXDS = Me.m_sSelectedCAXDS
            selectedCAXDts = Me.m_sSelectedCAXDts
            caxType = Me.m_iCaxType

            join = Me.m_sJoin
        End If
        Return res
    End Function

    ''' <summary>
    ''' This overload leaves m_iCaxType at its default of 0, so no CAX tables are offered, and the
    ''' CAX selections made in the dialog are not returned.
    ''' </summary>
    Public Shadows Function ShowAndReturn(ByRef sSelectedDS As String, ByRef sJoin As String, Optional exceptRtId As String = "") As DialogResult

        m_sSelectedDS = sSelectedDS
        m_sJoin = sJoin
        Me.m_sExceptRtId = exceptRtId
        Dim res As DialogResult = Me.ShowDialog()
        If res = Windows.Forms.DialogResult.OK Then
            sSelectedDS = m_sSelectedDS
            sJoin = m_sJoin
        End If
        Return res
    End Function

    ''' <summary>
    ''' Moves the current available row into the chosen list; GrdCol then adds it to the join table
    ''' drop-downs.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
        GrdChanged(grdNtables, grdYtables)
        GrdCol()
    End Sub

    ''' <summary>
    ''' Copies every available row in order into the chosen list and then empties the source; no
    ''' join rows change because only tables are added.
    ''' </summary>
    Private Sub cmdAddAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAddAll.Click
        Dim xRows As Integer, xI As Object

        xRows = grdNtables.RowCount
        If xRows = 0 Then Exit Sub
        With grdYtables
            For xI = 0 To xRows - 1
                .RowCount = .RowCount + 1
                .SetRow(.RowCount - 1, grdNtables.Text(xI, CESEnum_grdTablesCol.DispName), grdNtables.Text(xI, CESEnum_grdTablesCol.IsCax), _
                grdNtables.Text(xI, CESEnum_grdTablesCol.RealName))
            Next
        End With
        ' Emptying the source only after the loop keeps the indices read inside it valid.
        grdNtables.RowCount = 0
        GrdCol()
    End Sub

    ''' <summary>
    ''' Appends an empty join row with "=" preset as the operator.
    ''' </summary>
    Private Sub cmdAddJoin_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAddJoin.Click
        grd.RowCount = grd.RowCount + 1
        grd.Text(grd.RowCount - 1, CESEnum_GrdCol.GrdColOP) = "="
        ' After the increment the count is at least one, so Delete join ends up enabled here.
        If grd.RowCount > 0 Then
            Me.cmdDelJoin.Enabled = True
        Else
            Me.cmdDelJoin.Enabled = False
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' IfDelJoin must run before GrdChanged, because it reads the current chosen row that
    ''' GrdChanged removes.
    ''' </summary>
    Private Sub cmdDel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDel.Click
        IfDelJoin()

        GrdChanged(grdYtables, grdNtables)
        GrdCol()
    End Sub

    ''' <summary>
    ''' Removes every join row that names the current chosen table on either side, so no join can
    ''' point at a table that is leaving the list.
    ''' </summary>
    Private Sub IfDelJoin()
        Dim Text11 As String
        Dim XI As Integer
        ' An empty display name, such as when no row is current, leaves the joins untouched.
        Text11 = grdYtables.Text(grdYtables.CurrentRowIndex, CESEnum_grdTablesCol.DispName)
        If Text11 = "" Then
            Exit Sub
        End If
        ' Walking from the last row down keeps RemoveAt from shifting rows not yet visited; with
        ' joins A-B, C-D and B-C and table B removed, rows 2 and 0 go and C-D stays.
        For XI = grd.RowCount - 1 To 0 Step -1
            If grd.Text(XI, CESEnum_GrdCol.GrdColT1) = Text11 Or grd.Text(XI, CESEnum_GrdCol.GrdColT2) = Text11 Then
                grd.Rows.RemoveAt(XI)
            End If
        Next
        ' Delete join stays usable only while some join row remains.
        cmdDelJoin.Enabled = grd.RowCount > 0
    End Sub

    ''' <summary>
    ''' Moves every chosen table back to the available list; with no tables left to join, all join
    ''' rows are dropped too.
    ''' </summary>
    Private Sub cmdDelAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDelAll.Click
        Dim xRows As Integer, I As Integer

        xRows = grdYtables.RowCount
        If xRows = 0 Then Exit Sub
        With grdNtables
            For I = 0 To xRows - 1
                .RowCount = .RowCount + 1
                .SetRow(.RowCount - 1, grdYtables.Text(I, CESEnum_grdTablesCol.DispName), grdYtables.Text(I, CESEnum_grdTablesCol.IsCax), _
                grdYtables.Text(I, CESEnum_grdTablesCol.RealName))
            Next
        End With
        grdYtables.RowCount = 0
        grd.RowCount = 0
        cmdDelJoin.Enabled = False
        GrdCol()
    End Sub

    ''' <summary>
    ''' Iterating the selection from its end keeps the index inside the collection as it shrinks
    ''' after each removal, and each row is removed by its current Index.
    ''' </summary>
    Private Sub cmdDelJoin_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDelJoin.Click
        Dim xi As Long
        If grd.RowCount = 0 Then Exit Sub
        For xi = grd.SelectedRows.Count - 1 To 0 Step -1
            grd.Rows.RemoveAt(grd.SelectedRows(xi).Index)
        Next
        If grd.RowCount = 0 Then cmdDelJoin.Enabled = False
    End Sub

    ''' <summary>
    ''' Builds the dialog's results from the grids; any error raised while doing so is reported and
    ''' the dialog stays open.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        On Error GoTo errTrap_Renamed
        Dim xI As Integer
        Dim Elm, Elm1 As System.Xml.XmlElement
        Dim Xml As System.Xml.XmlDocument
        ' A failed check has already shown its message inside Valid, so returning here keeps the
        ' dialog open with the user's edits.
        If Not Valid() Then Exit Sub
        Me.m_sSelectedDS = ""
        Me.m_sSelectedCAXDS = ""
        Me.m_sSelectedCAXDts = ""
        Me.m_sJoin = ""

        ' Output strings are cleared first and rebuilt in grid order. For example, rows (Orders,
        ' 0, 12) and (Items, 1, ITM) give DS "Orders", CAXDS "ITM" and CAXDts "Items".
        If grdYtables.RowCount > 0 Then
            For xI = 0 To grdYtables.RowCount - 1
                ' The hidden flag column decides the destination: 0 goes to the semicolon list of
                ' display names, any other value goes to the two comma lists.
                If grdYtables.Text(xI, CESEnum_grdTablesCol.IsCax) = 0 Then
                    Me.m_sSelectedDS = IIf(Me.m_sSelectedDS = "", grdYtables.Text(xI, CESEnum_grdTablesCol.DispName), _
                    Me.m_sSelectedDS & ";" & grdYtables.Text(xI, CESEnum_grdTablesCol.DispName))
                Else
                    Me.m_sSelectedCAXDS = IIf(Me.m_sSelectedCAXDS = "", grdYtables.Text(xI, CESEnum_grdTablesCol.RealName), _
                    Me.m_sSelectedCAXDS & "," & grdYtables.Text(xI, CESEnum_grdTablesCol.RealName))

                    Me.m_sSelectedCAXDts = IIf(Me.m_sSelectedCAXDts = "", grdYtables.Text(xI, CESEnum_grdTablesCol.DispName), _
                    Me.m_sSelectedCAXDts & "," & grdYtables.Text(xI, CESEnum_grdTablesCol.DispName))
                End If
            Next
        End If
        ' An empty left table in the first join row is taken as "no joins": m_sJoin stays empty
        ' and no later rows are serialized.
        If grd.Text(0, CESEnum_GrdCol.GrdColT1) = "" Then
            Me.m_sJoin = ""
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
            Exit Sub
        End If

        ' The Joins element is never appended to the document; only its OuterXml is kept.
        Xml = New System.Xml.XmlDocument

        Elm1 = Xml.CreateElement("Joins")
        For xI = 0 To grd.RowCount - 1
            Elm = Xml.CreateElement("Join")
            ' Each side is stored as table and field joined by a dot, which InitGrid later splits
            ' back apart on the dot.
            Elm.SetAttribute("Tab", grd.Text(xI, CESEnum_GrdCol.GrdColT1) & "." & grd.Text(xI, CESEnum_GrdCol.GrdColF1))
            Elm.SetAttribute("OP", grd.Text(xI, CESEnum_GrdCol.GrdColOP))
            Elm.SetAttribute("Tab2", grd.Text(xI, CESEnum_GrdCol.GrdColT2) & "." & grd.Text(xI, CESEnum_GrdCol.GrdColF2))

            ' Flags come from the hidden columns. For example, Orders.Id = Items.OrderId with
            ' Items from the CAX list yields a Join with Tab "Orders.Id", OP "=", Tab2
            ' "Items.OrderId", IsCax "0", IsCax2 "1".
            Elm.SetAttribute("IsCax", grd.Text(xI, CESEnum_GrdCol.GrdColT1Type))
            Elm.SetAttribute("IsCax2", grd.Text(xI, CESEnum_GrdCol.GrdColT2Type))

            Elm1.AppendChild(Elm)
        Next
        ' The result is the bare fragment, for example a Joins element holding one Join element
        ' per grd row, in row order.
        Me.m_sJoin = Elm1.OuterXml
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub
' Reached by On Error from any failure above; EchoError reports it and the sub ends without
' setting DialogResult.
errTrap_Renamed:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub
    ''' <summary>
    ''' Each Err.Raise jumps to errhand, which shows the message and returns False; so the first
    ''' failing rule, checked row by row in order, is the only one reported.
    ''' </summary>
    Private Function Valid() As Boolean
        On Error GoTo errhand

        Dim xI As Integer, XJ As Integer
        Dim Value1, Value2 As String
        Dim xRet As Boolean

        xRet = False

        With grd
            For xI = 0 To .RowCount - 1
                ' The right table, both fields and the operator must be filled. The left table is
                ' not tested here, and an empty left table in row 0 is what cmdOk_Click reads as
                ' no joins.
                If .Text(xI, CESEnum_GrdCol.GrdColF1) = "" Or .Text(xI, CESEnum_GrdCol.GrdColOP) = "" Or _
                    .Text(xI, CESEnum_GrdCol.GrdColT2) = "" Or .Text(xI, CESEnum_GrdCol.GrdColF2) = "" Then
                    Err.Raise(36810, , ResourceControl.LoadResString(GetMyStr(121050)))
                End If

                ' A table may not join to itself; under Option Compare Text, "Orders" and "orders"
                ' count as the same table.
                If .Text(xI, CESEnum_GrdCol.GrdColT1) = .Text(xI, CESEnum_GrdCol.GrdColT2) Then
                    Err.Raise(36811, , ResourceControl.LoadResString(GetMyStr(121066)))
                End If

                ' Row signature: left table and field, operator, right table and field. For
                ' example, "Orders.Id=Items.OrderId".
                Value1 = .Text(xI, CESEnum_GrdCol.GrdColT1) & "." & .Text(xI, CESEnum_GrdCol.GrdColF1) & _
                        .Text(xI, CESEnum_GrdCol.GrdColOP) & .Text(xI, CESEnum_GrdCol.GrdColT2) & "." & .Text(xI, CESEnum_GrdCol.GrdColF2)

                ' Only later rows are compared, so each pair is tested once; two rows with equal
                ' signatures in any letter case raise the duplicate error.
                For XJ = xI + 1 To .RowCount - 1
                    Value2 = .Text(XJ, CESEnum_GrdCol.GrdColT1) & "." & .Text(XJ, CESEnum_GrdCol.GrdColF1) & _
                          .Text(XJ, CESEnum_GrdCol.GrdColOP) & .Text(XJ, CESEnum_GrdCol.GrdColT2) & "." & .Text(XJ, CESEnum_GrdCol.GrdColF2)
                    If Value1 = Value2 Then
                        Err.Raise(36822, , ResourceControl.LoadResString(GetMyStr(121106)))
                    End If
                Next
            Next
        End With
        Return True
' EchoError gets the raised number and the resource text chosen above, and the dialog stays open
' because cmdOk_Click returns on False.
errhand:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Return xRet
    End Function

    ''' <summary>
    ''' The order matters. m_oDbTables and m_oCAXTables must exist before InitShowGrd looks names up. The chosen grid
    ''' and m_sExceptDtIds must be filled before InitTree selects the first node, because that
    ''' selection runs ShowTables, which excludes both. InitGrid must add grd's columns before
    ''' GrdCol sets their drop-downs.
    ''' </summary>
    Private Sub frmDgn_TRule_Table_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo errTrap_Renamed

        ' Restores saved layout for this form; FormClosing saves it with the same arguments.
        SettingXmlHelper.LoadFormSettingsXml(Me, "", 0)
        Me.uo_Search.Grid = Me.grdNtables
        Me.uo_Search.HideResult()

        ' Fetched for the current login's user; later lookups in InitShowGrd, GetTable and
        ' grd_popup all go through this collection first.
        m_oDbTables = SimpleQry.GetTablesForDesigner(g_newConnState.loginInfo.userId, True, False, False)
        ' With no CAX type an empty collection is created, so later code can use m_oCAXTables
        ' without a null check.
        m_oCAXTables = If(m_iCaxType = 0, New ESDBTables, SimpleQry.GetCaxTablesFromXml(CaxFunc.GetCaxDD(m_iCaxType)))

        ''获取例外表
        If Not String.IsNullOrEmpty(Me.m_sExceptRtId) Then
            Dim i As Integer
            Dim item As ESRtTable
            Dim items As New ESRtTables
            ' GetRtts lists the tables mapped to the excluded menu Id; their DtId values form the
            ' exclusion string.
            items = SimpleQry.GetRtts(Me.m_sExceptRtId)

            For i = 0 To items.Count - 1
                item = items.Item(i)
                With item
                    ' DtIds are joined with ";". For example, two items with DtIds 5 and 9 give
                    ' "5;9".
                    m_sExceptDtIds = IIf(m_sExceptDtIds = "", item.DtId, m_sExceptDtIds & ";" & CStr(item.DtId))
                End With
            Next
        End If
        InitShowGrd()
        InitTree()
        InitGrid()
        GrdCol()
' Normal exit and the error path both end here; Resume clears the error state before leaving.
exitHandler:
        Exit Sub
errTrap_Renamed:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume exitHandler
    End Sub

    ''' <summary>
    ''' Each list grid gets three columns in the order of CESEnum_grdTablesCol: a visible 110-wide
    ''' name column and two zero-width columns for the CAX flag and RealName.
    ''' </summary>
    Private Sub InitShowGrd()
        grdNtables.ClearCols()
        grdYtables.ClearCols()

        grdNtables.AddCol("", 110, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlTextBox, MyGrid.CESEnum_GridColDataType.METString, _
        System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdYtables.AddCol("", 110, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlTextBox, MyGrid.CESEnum_GridColDataType.METString, _
        System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        ' The AddCol calls interleave the two grids, but each grid still receives its own three
        ' columns in order.
        grdNtables.AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlTextBox, MyGrid.CESEnum_GridColDataType.METString, _
        System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdYtables.AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlTextBox, MyGrid.CESEnum_GridColDataType.METString, _
        System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdYtables.AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlTextBox, MyGrid.CESEnum_GridColDataType.METString, _
        System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdNtables.AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlTextBox, MyGrid.CESEnum_GridColDataType.METString, _
        System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdYtables.RowCount = 0

        Dim arrStrs() As String
        Dim item As Integer
        Dim dbTable As ESDBTable

        ' Names not found in m_oDbTables are skipped without notice. For example, "Orders;Gone"
        ' restores only Orders when Gone is unknown.
        If m_sSelectedDS <> "" Then
            arrStrs = Split(m_sSelectedDS, ";")
            For item = 0 To UBound(arrStrs)
                ' An ordinary row stores the table Id in its RealName column, which ShowTables
                ' uses to hide chosen tables by Id.
                dbTable = m_oDbTables.Item(arrStrs(item))

                If Not dbTable Is Nothing Then
                    grdYtables.RowCount = grdYtables.RowCount + 1
                    grdYtables.SetRow(grdYtables.RowCount - 1, dbTable.Name, 0, dbTable.Id)
                End If
            Next

        End If


        ' CAX entries come from the comma list of RealName values and are marked with flag 1.
        If m_sSelectedCAXDS <> "" Then
            arrStrs = Split(m_sSelectedCAXDS, ",")
            For item = 0 To UBound(arrStrs)
                dbTable = m_oCAXTables.Item(arrStrs(item))
                If Not dbTable Is Nothing Then
                    grdYtables.RowCount = grdYtables.RowCount + 1
                    grdYtables.SetRow(grdYtables.RowCount - 1, dbTable.Name, 1, dbTable.RealName)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Adds grd's columns in CESEnum_GrdCol order: left table (combo), left field (popup), operator
    ''' (combo, no header), right table (combo), right field (popup), then the two zero-width flag
    ''' columns.
    ''' </summary>
    Private Sub InitGrid()
        With grd
            .AddCol(ResourceControl.LoadResString(GetMyStr(121140)), 130, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlCombo, MyGrid.CESEnum_GridColDataType.METString, _
            System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(GetMyStr(121156)), 130, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlPopup, MyGrid.CESEnum_GridColDataType.METString, _
            System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol("", 80, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlCombo, MyGrid.CESEnum_GridColDataType.METString, _
            System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(GetMyStr(121172)), 130, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlCombo, MyGrid.CESEnum_GridColDataType.METString, _
            System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(GetMyStr(121188)), 130, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlPopup, MyGrid.CESEnum_GridColDataType.METString, _
            System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)

            ''包括表类型和表关联的表
            .AddCol(GetMyStr(121204), 0, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlTextBox, MyGrid.CESEnum_GridColDataType.METString, _
           System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(GetMyStr(121212), 0, MyGrid.CESEnum_GridColEditStyle.ESMyGridControlTextBox, MyGrid.CESEnum_GridColDataType.METString, _
          System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        End With


        ' The operator column offers three fixed choices, and row 0's operator is preset before
        ' any saved joins are loaded.
        Dim dropColl As New ArrayList
        dropColl.Add(New CboItem(GetMyStr(121220)))
        dropColl.Add(New CboItem(GetMyStr(121226)))
        dropColl.Add(New CboItem(GetMyStr(121234)))
        grd.SetDropDown(CESEnum_GrdCol.GrdColOP, dropColl)
        grd.Text(0, CESEnum_GrdCol.GrdColOP) = GetMyStr(121242)


        Dim Elm, Elm2 As System.Xml.XmlElement, I As Integer
        Dim arStr() As String
        Dim arrStrs() As String

        Dim Xml As System.Xml.XmlDocument
        Xml = New System.Xml.XmlDocument
        ' With no resolver, LoadXml fetches no external DTDs or entities while parsing m_sJoin.
        Xml.XmlResolver = Nothing

        I = -1
        If m_sJoin <> "" Then
            Xml.LoadXml(m_sJoin)
            Elm = Xml.DocumentElement
            ' Rows are created up front so SetRow can write each Join element by its index I.
            grd.RowCount = Elm.ChildNodes.Count

            For Each Elm2 In Elm.ChildNodes
                ' Splitting "Orders.Id" on the dot yields the table in element 0 and the field in
                ' element 1.
                arStr = Split(Elm2.GetAttribute("Tab"), ".")
                arrStrs = Split(Elm2.GetAttribute("Tab2"), ".")

                I = I + 1

                ' The flag columns take the stored IsCax/IsCax2 attributes when present; otherwise
                ' they are derived from a table lookup.
                grd.SetRow(I, arStr(0), arStr(1), Elm2.GetAttribute("OP"), arrStrs(0), arrStrs(1), GetSql_ParseJoin_IsCax(Elm2, arStr(0), "IsCax"), GetSql_ParseJoin_IsCax(Elm2, arrStrs(0), "IsCax2"))
                ' This call rewrites the row's flag columns from a fresh table lookup. Through
                ' GetTable it also loads the field list of an ordinary table, which grd_popup
                ' later offers.
                Me.SelectedIndexChanged(I, CESEnum_GrdCol.GrdColT1, arStr(0))
                Me.SelectedIndexChanged(I, CESEnum_GrdCol.GrdColT2, arrStrs(0))
            Next

            Xml = Nothing
            Elm = Nothing
            Elm2 = Nothing
            ' Delete join starts enabled only when the first restored row names a left table.
            cmdDelJoin.Enabled = False
            If grd.RowCount > 0 Then
                If grd.Text(0, CESEnum_GrdCol.GrdColT1) <> "" Then cmdDelJoin.Enabled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' A present attribute is converted with CType, so a non-numeric value throws. Without the
    ''' attribute, the result is 0 if the name is among the ordinary tables and 1 otherwise, even
    ''' when the CAX list lacks it too.
    ''' </summary>
    Private Function GetSql_ParseJoin_IsCax(ByVal node As System.Xml.XmlElement, ByVal tabName As String, ByVal name As String) As Integer
        Dim ret As Integer = 0
        Dim isCax As Integer

        If Not node.Attributes.GetNamedItem(name) Is Nothing Then
            ret = CType(node.GetAttribute(name), Integer)
        Else
            GetTable(tabName, isCax)
            ret = isCax
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Both table columns of grd share one list of the chosen display names, rebuilt from
    ''' grdYtables on each call.
    ''' </summary>
    Private Sub GrdCol()
        Dim iRow As Integer, I As Integer
        iRow = grdYtables.RowCount
        ' With no chosen tables the drop-downs keep their previous items; only Add join is
        ' disabled below.
        If iRow > 0 Then
            Dim Arr As New ArrayList
            For I = 0 To iRow - 1
                Arr.Add(New CboItem(grdYtables.Text(I, CESEnum_grdTablesCol.DispName)))
            Next
            grd.SetDropDown(CESEnum_GrdCol.GrdColT1, Arr)
            grd.SetDropDown(CESEnum_GrdCol.GrdColT2, Arr)
        End If
        If grdYtables.RowCount >= 1 Then
            cmdAddJoin.Enabled = True
        Else
            cmdAddJoin.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Builds the tree: fixed top-level nodes, view classes, temporary classes, then one node per
    ''' designer menu item. Selecting the All node at the end triggers the first ShowTables.
    ''' </summary>
    Private Sub InitTree()
        Dim arrStrs() As String
        Dim item As Integer
        Dim tmpClassRepo As ESTmpClassRepo
        Dim tmpClasss As ESTmpClasss
        Dim sMenuStr As String
        Dim sMenuPath As String
        Dim sFullPath As String

        tv.AddNode(GetMyStr(121324) & CESEnum_TreeNode.NodAll, ResourceControl.LoadResString(GetMyStr(121330)), "", GetMyStr(121346), "", False, False, False, Nothing)
        tv.AddNode(GetMyStr(121362) & CESEnum_TreeNode.NodOuter, ResourceControl.LoadResString(GetMyStr(121368)), "", GetMyStr(121384), "", False, False, False, Nothing)
        tv.AddNode(GetMyStr(121400) & CESEnum_TreeNode.NodSys, ResourceControl.LoadResString(GetMyStr(121406)), "", GetMyStr(121422), "", False, False, False, Nothing)
        tv.AddNode(GetMyStr(121438) & CESEnum_TreeNode.NodView, ResourceControl.LoadResString(GetMyStr(121444)), "", GetMyStr(121460), "", False, False, False, Nothing)
        tv.AddNode(GetMyStr(121476) & CESEnum_TreeNode.NodTmp, ResourceControl.LoadResString(GetMyStr(121482)), "", GetMyStr(121498), "", False, False, False, Nothing)

        ' View classes are added right after the fixed nodes so their parent node already exists.
        AddView_Class()

        ' m_oMenu is replaced here and later reused by GetRtIdsFromMenu when a non-leaf
        ' menu-derived node is selected.
        m_oMenu = SimpleQry.GetMenuOfDesigner(g_newConnState.loginInfo.userId, True, False, False)

        sMenuStr = ""
        For item = 0 To m_oMenu.Count - 1
            ' Collects each menu item's Path into one semicolon list, which GetTree uses to pick
            ' the temporary classes to return.
            PubFunc.AppItemToList(m_oMenu.Item(item).Path, sMenuStr, ";", False)
        Next

        tmpClassRepo = New ESTmpClassRepo
        tmpClassRepo.Connect(g_newConnState, "", "")
        tmpClasss = tmpClassRepo.GetTree(sMenuStr)

        ' A repository error is reported, but the loop below still runs over whatever GetTree
        ' returned.
        If tmpClassRepo.ErrNumber <> 0 Then
            ErrorControl.EchoError(tmpClassRepo.ErrNumber, tmpClassRepo.ErrDescription, Me.Text, True, 0)
        End If

        sFullPath = ""
        ' Each class is parented under its SuperId node when that node already exists, otherwise
        ' under the temporary root, as Class_AddToTree decides.
        For item = 0 To tmpClasss.Count - 1
            Class_AddToTree(GetMyStr(121520) & tmpClasss(item).ClassId, tmpClasss(item).ClassName, GetMyStr(121526) & tmpClasss(item).SuperId, tmpClasss(item).SuperId)
        Next

        For item = 0 To m_oMenu.Count - 1
            With m_oMenu.Item(item)
                ' The excluded menu item gets no tree node, and its Id stays out of m_sRtIds.
                If .Id = m_sExceptRtId Then Continue For
                m_sRtIds = IIf(m_sRtIds = "", .Id, m_sRtIds & "," & .Id)
                ' Items whose node key already exists are not added a second time.
                If tv.Nodes(GetMyStr(121538) & .Id) Is Nothing Then
                    If .Path = "" Then
                        sFullPath = ""
                    Else
                        ' Strips the first and last character of Path; for example, "-3-7-"
                        ' becomes "3-7", and its last "-" segment, "7", becomes the parent key.
                        sFullPath = Mid(m_oMenu.Item(item).Path, 2, Len(m_oMenu.Item(item).Path) - 2)
                    End If
                    If sFullPath = "" Then
                        sMenuPath = ""
                    Else
                        arrStrs = Split(sFullPath, "-")
                        sMenuPath = arrStrs(UBound(arrStrs))
                    End If
                    ' sFullPath is passed as TmpClass's menuPath parameter and .MenuPath as its
                    ' fullPath parameter, so TmpClass splits the first on ";" and the second on
                    ' "-".
                    TmpClass(.Id, .Name, sMenuPath, .Menu, sFullPath, .MenuPath)
                End If
            End With
        Next
        tv.SelectedNode = tv.Nodes(GetMyStr(121550) & CStr(CESEnum_TreeNode.NodAll))

    End Sub
    ''' <summary>
    ''' Parents a temporary class under the node keyed fKey, falling back to the temporary root when
    ''' superId is 0 or fKey is not in the tree yet.
    ''' </summary>
    Private Sub Class_AddToTree(ByVal key As String, ByVal name As String, ByVal fKey As String, ByVal superId As Integer)
        Dim sFkey As String
        Dim tmpKey As String

        tmpKey = GetMyStr(121556) & CESEnum_TreeNode.NodTmp
        ' Because fallback is decided at insert time, a class listed before its parent is attached
        ' to the root and stays there.
        If superId = 0 Then
            sFkey = tmpKey
        Else
            sFkey = fKey
            If tv.GetNode(sFkey) Is Nothing Then
                sFkey = tmpKey
            End If
        End If

        ' A key already in the tree is skipped, so repeated classes add no nodes.
        If tv.GetNode(key) Is Nothing Then
            tv.AddNode(key, name, sFkey, GetMyStr(121562), "", False, False, False, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Adds a menu item's node under one of three parents: the shared "Other" node when it has no
    ''' parent key, a newly built parent chain when that parent is missing, or the existing parent
    ''' node.
    ''' </summary>
    Private Sub TmpClass(ByVal key As String, ByVal text As String, ByVal fkey As String, ByVal menu As String, ByVal menuPath As String, ByVal fullPath As String)
        Dim arrStrs(), arrPath(), type As String, Item As Integer, tmpKey As String
        ' With no parent key, the node goes under the "Other" group, which sits under the
        ' temporary root and is created on first use.
        If fkey = "" Then
            ''用户临时分类，分类名为“其他”的下面
            If tv.GetNode(GetMyStr(121578) & CStr(CESEnum_TreeNode.NodOtherUnderTmp)) Is Nothing Then  ''防止重复
                tv.AddNode(GetMyStr(121584) & CStr(CESEnum_TreeNode.NodOtherUnderTmp), ResourceControl.LoadResString(GetMyStr(121590)), GetMyStr(121604) & CESEnum_TreeNode.NodTmp, GetMyStr(121610), "", False, False, False, Nothing)
            End If
            tv.AddNode(GetMyStr(121626) & key, text, GetMyStr(121632) & CESEnum_TreeNode.NodOtherUnderTmp, GetMyStr(121638), "", False, False, False, Nothing)
        Else
            ' tmpKey names the direct parent node for key; its existence decides whether a parent
            ' chain has to be built first.
            tmpKey = GetMyStr(121648) & fkey
            If tv.GetNode(tmpKey) Is Nothing Then
                ' With no path to build, a single parent node captioned by menu is created under
                ' the temporary root.
                If menuPath = "" Then
                    tv.AddNode(tmpKey, menu, GetMyStr(121654) & CESEnum_TreeNode.NodTmp, GetMyStr(121660), "", False, False, False, Nothing)
                    tv.AddNode(GetMyStr(121676) & key, text, tmpKey, GetMyStr(121682), "", False, False, False, Nothing)
                Else
                    ' arrPath supplies node keys and arrStrs their captions by the same index, so
                    ' fullPath needs at least as many "-" parts as menuPath has ";" parts.
                    arrPath = Split(menuPath, ";")
                    arrStrs = Split(fullPath, "-")
                    type = GetMyStr(121704) & CESEnum_TreeNode.NodTmp
                    ' Existing levels are reused. type moves down one level per step, so each new
                    ' path node is a child of the previous one.
                    For Item = 0 To UBound(arrPath)
                        If tv.GetNode(GetMyStr(121710) & arrPath(Item)) Is Nothing Then  ''防止重复
                            tv.AddNode(GetMyStr(121716) & arrPath(Item), arrStrs(Item), type, GetMyStr(121722), "", False, False, False, Nothing)
                        End If
                        type = GetMyStr(121738) & arrPath(Item)
                    Next
                    ' The item is then placed under tmpKey, which must be among the keys just
                    ' built for the node to be parented there.
                    tv.AddNode(GetMyStr(121744) & key, text, tmpKey, GetMyStr(121750), "", False, False, False, Nothing)
                End If
            Else
                ' The parent already exists, so only the item node is added.
                tv.AddNode(GetMyStr(121760) & key, text, tmpKey, GetMyStr(121766), "", False, False, False, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps Delete join in step with the row count and records the table text that
    ''' grd_SelectedIndexChanged compares against.
    ''' </summary>
    Private Sub grd_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellClick
        If grd.RowCount > 0 Then
            Me.cmdDelJoin.Enabled = True
        Else
            Me.cmdDelJoin.Enabled = False
        End If
        ' The capture runs when the real column index is 1 or the raw event index is 4.
        If grd.RealColumnIndex(e.ColumnIndex) = 1 Or e.ColumnIndex = 4 Then
            m_sCellText = grd.Text(e.RowIndex, e.ColumnIndex)
        End If
    End Sub

    ''' <summary>
    ''' Moves the current row of g1 to the end of g2, copying all three columns; an empty g1 does
    ''' nothing.
    ''' </summary>
    Private Sub GrdChanged(ByVal g1 As MyGrid, ByVal g2 As MyGrid)
        If g1.RowCount = 0 Then Exit Sub

        With g2
            .RowCount = .RowCount + 1
            ' The row is appended to g2 before it is removed from g1, so CurrentRowIndex still
            ' points at the source row while it is copied.
            .SetRow(.RowCount - 1, g1.Text(g1.CurrentRowIndex, CESEnum_grdTablesCol.DispName), g1.Text(g1.CurrentRowIndex, CESEnum_grdTablesCol.IsCax), g1.Text(g1.CurrentRowIndex, CESEnum_grdTablesCol.RealName))
        End With
        ' After removal the grid picks a new current row, which the next single move will use.
        g1.Rows.RemoveAt(g1.CurrentRowIndex)
    End Sub

    ''' <summary>
    ''' Splits the node name at the first occurrence of the separator string, looked up without
    ''' case, then fills grdNtables according to the prefix.
    ''' </summary>
    Private Sub tv_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        Dim iPos As Integer
        ' With a match, text before the separator becomes NodeType and text after it becomes
        ' ItemKey. Without one, the whole name is NodeType and ItemKey is empty.
        iPos = InStr(1, e.Node.Name, GetMyStr(121776), CompareMethod.Text)
        If iPos > 0 Then
            m_oState.NodeType = Mid(e.Node.Name, 1, iPos - 1)
            m_oState.ItemKey = Mid(e.Node.Name, iPos + 1)
        Else
            m_oState.NodeType = Mid(e.Node.Name, 1)
            m_oState.ItemKey = ""
        End If

        ' Only the six fixed top-level nodes, those keyed from CESEnum_TreeNode NodAll through
        ' NodCax, get their own filter here.
        Select Case m_oState.NodeType
            Case GetMyStr(121782) & CStr(CESEnum_TreeNode.NodAll)
                Me.ShowTables(GetMyStr(121788))
            Case GetMyStr(121798) & CStr(CESEnum_TreeNode.NodOuter)
                Me.ShowTables(GetMyStr(121804))
            Case GetMyStr(121818) & CStr(CESEnum_TreeNode.NodSys)
                Me.ShowTables(GetMyStr(121824))
            Case GetMyStr(121834) & CStr(CESEnum_TreeNode.NodTmp)
                Me.ShowTables(GetMyStr(121840))
            Case GetMyStr(121850) & CStr(CESEnum_TreeNode.NodView)
                Me.ShowTables(GetMyStr(121856))
            Case GetMyStr(121868) & CStr(CESEnum_TreeNode.NodCax)
                Me.ShowTables(GetMyStr(121874))
            ' Class and menu nodes fall through to the default filter code.
            Case Else
                Me.ShowTables(GetMyStr(121884))
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the available list for one filter code, skipping any table whose RealName is
    ''' already chosen or excluded.
    ''' </summary>
    Private Sub ShowTables(ByVal type As String)
        Dim icount As Integer
        Dim I As Integer
        Dim sDtNames As String = ""

        grdNtables.RowCount = 0

        ' The CAX filter is the only branch that reads m_oCAXTables; every other branch filters
        ' m_oDbTables.
        Dim dts As ESDBTables = m_oDbTables

        icount = dts.Count

        ' Chosen rows contribute their RealName column, which holds the table Id for ordinary
        ' tables, so it matches the CStr(Id) passed to AddTable below.
        If grdYtables.RowCount > 0 Then
            For I = 0 To grdYtables.RowCount - 1
                sDtNames = IIf(sDtNames = "", grdYtables.Text(I, CESEnum_grdTablesCol.RealName), sDtNames & GetMyStr(121898) & grdYtables.Text(I, CESEnum_grdTablesCol.RealName))
            Next
        End If
        ' Excluded DtIds are appended to the same list, so they are hidden under every filter.
        If Not String.IsNullOrEmpty(m_sExceptDtIds) Then
            sDtNames = IIf(sDtNames = "", m_sExceptDtIds, sDtNames & GetMyStr(121904) & m_sExceptDtIds)
        End If

        ' Each case pairs a filter code with a predicate: the first takes created tables and
        ' views, the second tables with an FdsName but not views, the third built-in tables, and
        ' the fourth views in the selected view class.
        Select Case type
            Case GetMyStr(121910)
                For I = 0 To icount - 1
                    ' Tables that are neither created nor views are left out.
                    If dts.Item(I).Created Or dts.Item(I).IsView Then
                        Me.AddTable(sDtNames, dts.Item(I).Name, CStr(dts.Item(I).Id), 0)
                    End If
                Next
            Case GetMyStr(121920)
                For I = 0 To icount - 1
                    ' The second filter takes only tables that have an FdsName and are not views.
                    If dts.Item(I).FdsName <> "" And Not dts.Item(I).IsView Then
                        Me.AddTable(sDtNames, dts.Item(I).Name, CStr(dts.Item(I).Id), 0)
                    End If
                Next
            Case GetMyStr(121934)
                For I = 0 To icount - 1
                    If dts.Item(I).BuiltIn Then
                        Me.AddTable(sDtNames, dts.Item(I).Name, CStr(dts.Item(I).Id), 0)
                    End If

                Next
            Case GetMyStr(121944)
                For I = 0 To icount - 1
                    With dts.Item(I)
                        ' An empty ItemKey shows every view. Otherwise ViewClassPath must contain
                        ' the class key wrapped in the two delimiter strings.
                        If .IsView And (m_oState.ItemKey = "" OrElse .ViewClassPath.Contains(GetMyStr(121956) & m_oState.ItemKey & GetMyStr(121962))) Then
                            Me.AddTable(sDtNames, .Name, CStr(.Id), 0)
                        End If

                    End With
                Next

            Case GetMyStr(121968)
                ''临时分类-
                For I = 0 To icount - 1
                    With dts.Item(I)
                        ' Takes created tables or views mapped to any menu Id collected in
                        ' m_sRtIds.
                        If PubFunc.SetsHasIntersection(m_sRtIds, .MapByRtIds, ",") Then
                            If .Created Or .IsView Then
                                Me.AddTable(sDtNames, .Name, CStr(.Id), 0)
                            End If
                        End If
                    End With
                Next
            Case GetMyStr(121984)
                ' A leaf node matches tables whose wrapped MapByRtIds contains the node name minus
                ' its first character. A non-leaf node matches tables mapped to any menu Id under
                ' it.
                If Me.tv.CurrentNode.Nodes.Count = 0 Then
                    For I = 0 To icount - 1
                        With dts.Item(I)
                            ' Both sides are wrapped in delimiter strings before the substring
                            ' test, which runs without case.
                            If InStr(GetMyStr(121998) & .MapByRtIds & GetMyStr(122004), GetMyStr(122010) & Mid(Me.tv.CurrentNode.Name, 2) & GetMyStr(122016), CompareMethod.Text) > 0 Then
                                If .Created Or .IsView Then
                                    Me.AddTable(sDtNames, .Name, CStr(.Id), 0)
                                End If
                            End If
                        End With
                    Next
                Else
                    ' GetRtIdsFromMenu reads tv.CurrentNode, so it depends on the node just
                    ' selected being current.
                    Dim sIds As String
                    sIds = Me.GetRtIdsFromMenu
                    For I = 0 To icount - 1
                        With dts.Item(I)
                            If PubFunc.SetsHasIntersection(sIds, .MapByRtIds, ",") Then
                                If .Created Or .IsView Then
                                    Me.AddTable(sDtNames, .Name, CStr(.Id), 0)
                                End If
                            End If
                        End With
                    Next
                End If
            ' The CAX filter lists m_oCAXTables entries with flag 1 instead of reading
            ' m_oDbTables.
            Case GetMyStr(122028)
                Me.AddCaxTables(sDtNames)
        End Select

        grdNtables.AutoResizeColumns()
        grdNtables.Refresh()
    End Sub
    ''' <summary>
    ''' Returns the comma-joined Ids of menu items whose Path equals the current node name minus its
    ''' first character, or contains it between the two delimiter strings. For the "Other" node it
    ''' instead takes items with an empty Path.
    ''' </summary>
    Private Function GetRtIdsFromMenu() As String
        Dim sId As String
        Dim I As Integer
        sId = ""
        For I = 0 To Me.m_oMenu.Count - 1
            With Me.m_oMenu.Item(I)

                ' The containment test lets a node match every item whose Path runs through it,
                ' not only items directly beneath it.
                If Mid(Me.tv.CurrentNode.Name, 2) = .Path Or InStr(1, .Path, GetMyStr(122038) & Mid(Me.tv.CurrentNode.Name, 2) & GetMyStr(122044), CompareMethod.Text) > 0 Then
                    sId = IIf(sId = "", .Id, sId & "," & .Id)
                ElseIf Me.tv.CurrentNode.Name = GetMyStr(122056) & CStr(CESEnum_TreeNode.NodOtherUnderTmp) AndAlso .Path = "" Then
                    sId = IIf(sId = "", .Id, sId & "," & .Id)
                End If
            End With
        Next
        GetRtIdsFromMenu = sId
    End Function
    ''' <summary>
    ''' Double-click does the same as the Add button.
    ''' </summary>
    Private Sub grdNtables_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdNtables.DoubleClick
        GrdChanged(grdNtables, grdYtables)
        GrdCol()

    End Sub

    ''' <summary>
    ''' Double-click does the same as the Delete button, including dropping the joins that name the
    ''' table.
    ''' </summary>
    Private Sub grdYtables_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdYtables.DoubleClick
        IfDelJoin()
        GrdChanged(grdYtables, grdNtables)
        GrdCol()
    End Sub
    ''' <summary>
    ''' Uses the real column index, as the other grd handlers do, when writing back the editing
    ''' control's text.
    ''' </summary>
    Private Sub grd_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellEndEdit
        Dim Col As Integer
        Col = grd.RealColumnIndex(e.ColumnIndex)
        Dim cboPnl As Panel

        If Not m_oFld Is Nothing Then
            grd.Text(e.RowIndex, Col) = m_oFld.Text

            If Col = 2 Or Col = 5 Then
                cboPnl = CType(m_oFld.Parent, Panel)
                cboPnl.Controls.Remove(m_oFld)
            End If
            m_oFld = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Looks in the ordinary tables first and, on a hit, fills an empty field list once from
    ''' SimpleQry so later calls reuse it. On a miss it tries the CAX list and sets isCAx to 1, even
    ''' if that lookup also fails.
    ''' </summary>
    Private Function GetTable(ByVal txt As String, ByRef isCAx As Integer) As ESDBTable
        Dim table As ESDBTable = Nothing
        Dim digitTable As ESDBTable
        isCAx = 0

        ' The shown callers ignore the returned table and use only isCAx and the field-loading
        ' side effect.
        digitTable = m_oDbTables.Item(txt)

        ' Setting isCAx to 1 before checking the CAX lookup makes unknown names count as CAX.
        If digitTable Is Nothing Then
            digitTable = m_oCAXTables.Item(txt)
            isCAx = 1
        ElseIf digitTable.Fields.Count = 0 Then
            digitTable.Fields = SimpleQry.GetSimpleFlds(digitTable.Id)
        End If
        table = digitTable
        digitTable = Nothing

        GetTable = table
    End Function
    ''' <summary>
    ''' Offers every CAX table not already chosen or excluded, with flag 1 and its RealName as the
    ''' key.
    ''' </summary>
    Private Sub AddCaxTables(ByVal dtNames As String)
        Dim I As Integer
        For I = 0 To m_oCAXTables.Count - 1
            AddTable(dtNames, m_oCAXTables.Item(I).Name, m_oCAXTables.Item(I).RealName, 1)
        Next
    End Sub
    ''' <summary>
    ''' Adds the table only when the wrapped realName does not occur in the wrapped exclusion list;
    ''' the test runs without case.
    ''' </summary>
    Private Sub AddTable(ByVal dtNames As String, ByVal Name As String, ByVal realName As String, ByVal isCax As Integer)
        If InStr(GetMyStr(122068) & dtNames & GetMyStr(122074), GetMyStr(122080) & realName & GetMyStr(122086), CompareMethod.Text) = 0 Then
            grdNtables.RowCount = grdNtables.RowCount + 1
            grdNtables.SetRow(grdNtables.RowCount - 1, Name, isCax, realName)
        End If
    End Sub
    ''' <summary>
    ''' Updates the row's flag column first, then clears the matching field when the chosen table
    ''' differs from the text captured on click, so no field from the previous table survives.
    ''' </summary>
    Private Sub grd_SelectedIndexChanged(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal itemData As Object, ByVal text As String) Handles grd.SelectedIndexChanged
        SelectedIndexChanged(rowIndex, columnIndex, text)

        ' Left-table changes clear the left field and right-table changes clear the right field;
        ' Update repaints the grid right away.
        If columnIndex = CESEnum_GrdCol.GrdColT1 And grd.Text(rowIndex, CESEnum_GrdCol.GrdColT1) <> m_sCellText Then
            grd.Text(rowIndex, CESEnum_GrdCol.GrdColF1) = ""
            grd.Update()
        ElseIf columnIndex = CESEnum_GrdCol.GrdColT2 And grd.Text(rowIndex, CESEnum_GrdCol.GrdColT2) <> m_sCellText Then
            grd.Text(rowIndex, CESEnum_GrdCol.GrdColF2) = ""
            grd.Update()
        End If
    End Sub
    ''' <summary>
    ''' For a table column with non-empty text, writes GetTable's 0/1 result into the matching
    ''' hidden flag column. Empty text or any other column leaves the flags unchanged.
    ''' </summary>
    Private Sub SelectedIndexChanged(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal text As String)
        Dim isCAx As Integer

        If (columnIndex = CESEnum_GrdCol.GrdColT1 Or columnIndex = CESEnum_GrdCol.GrdColT2) Then
            isCAx = 0
            ' A cleared table cell keeps its old flag until another table is chosen.
            If text <> "" Then
                GetTable(text, isCAx)
                grd.Text(rowIndex, IIf(columnIndex = 1, CESEnum_GrdCol.GrdColT1Type, CESEnum_GrdCol.GrdColT2Type)) = isCAx
            End If

        End If


    End Sub

    ''' <summary>
    ''' Loads every view class and adds it under the view root or its parent. An exception is
    ''' reported and ends the loop, leaving later classes out of the tree.
    ''' </summary>
    Private Sub AddView_Class()
        Dim globalClasss As ESViewClass
        Dim i As Integer

        Try
            globalClasss = New ESViewClass
            globalClasss = SimpleQry.GetAllViewClass()

            For i = 0 To globalClasss.Count - 1
                With globalClasss.Item(i)
                    ViewClass_AddToTree(.Id, .Name, .SuperId)
                End With
            Next
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, "", 0)
        End Try
    End Sub
    ''' <summary>
    ''' Node keys come from TvNodeKey with the NodView suffix; a class with superId 0 hangs directly
    ''' under the view root key.
    ''' </summary>
    Private Sub ViewClass_AddToTree(ByVal classId As Integer, ByVal name As String, ByVal superId As Integer)
        Dim key As String
        Dim sFkey As String

        key = TvNodeKey.NodeKey(CESEnum_TreeNode.NodView, classId)

        ' A parent key is built from superId whether or not that node exists yet.
        If superId = 0 Then
            sFkey = TvNodeKey.NodeKey(CESEnum_TreeNode.NodView)
        Else
            sFkey = TvNodeKey.NodeKey(CESEnum_TreeNode.NodView, superId)
        End If

        tv.AddNode(key, name, sFkey, DesignKey.NodeIcon(CESEnum_BaseTreeNode.NodViewClass), "", False, False, False, Nothing)
    End Sub

    ''' <summary>
    ''' Persists layout so the next Load restores it.
    ''' </summary>
    Private Sub frmDgn_TRule_Table_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        SettingXmlHelper.SaveFormSettingsXml(Me, "", 0)
    End Sub

    ''' <summary>
    ''' Offers the fields of the table in the same row: the left table when the popup was opened
    ''' from column 2, otherwise the right table.
    ''' </summary>
    Private Sub grd_popup(sender As Object, e As Ocx11.BtnPopupEventArgs) Handles grd.popup
        Dim newTable As System.Data.DataTable
        Dim flds As ESDBFields
        Dim i As Integer
        Dim newRow As DataRow
        Dim table As ESDBTable
        Dim dtName As String = ""

        newTable = New System.Data.DataTable
        newTable.Columns.Add(ResourceControl.LoadResString(GetMyStr(122104), GetMyStr(122120)))

        ' Column 2 is GrdColF1; the only other popup column is GrdColF2, served by the Else
        ' branch.
        If e.ColumnIndex = 2 Then
            dtName = grd.Text(e.RowIndex, CESEnum_GrdCol.GrdColT1)

        Else
            dtName = grd.Text(e.RowIndex, CESEnum_GrdCol.GrdColT2)
        End If

        If String.IsNullOrEmpty(dtName) Then Exit Sub

        ' Ordinary tables are tried first, then CAX tables; a name in neither list shows no popup.
        table = m_oDbTables.Item(dtName)

        If table Is Nothing Then
            table = m_oCAXTables.Item(dtName)
        End If
        If table Is Nothing Then Exit Sub

        ' Ordinary tables only have fields here if GetTable loaded them earlier, when the table
        ' was chosen or restored.
        flds = table.Fields

        For i = 0 To flds.Count - 1
            newRow = newTable.NewRow
            newRow.Item(0) = flds.Item(i).Name
            newTable.Rows.Add(newRow)

        Next

        ' The popup is modal; its OkHandler writes the picked name into grd before ShowDialog
        ' returns, and the form is disposed afterwards.
        Dim popu As New frmPub_SearchGrid
        popu.SetDataSource(newTable)

        ' The handler is attached to this popup instance only, and that instance is disposed right
        ' after ShowDialog.
        AddHandler popu.OkHandler, AddressOf grd_SelectField '' 绑定选中事件
        popu.ShowDialog()
        popu.Dispose()

    End Sub

    ''' <summary>
    ''' Copies column 1 of the popup's current row into grd's current cell, which is still the popup
    ''' cell because the popup is modal.
    ''' </summary>
    Private Sub grd_SelectField(ByVal Grid As Ocx11.MyGrid)
        Dim currCell As System.Windows.Forms.DataGridViewCell
        Dim selectedField As String
        Dim selecRow As Integer
        Dim selecCol As Integer
        selectedField = Grid.Text(Grid.CurrentRowIndex, 1)
        ' The real column index is needed because grd.Text is addressed with real indices.
        currCell = Me.grd.CurrentCell
        selecRow = currCell.RowIndex
        selecCol = Me.grd.RealColumnIndex(currCell.ColumnIndex)
        Me.grd.Text(selecRow, selecCol) = selectedField

    End Sub

    ''' <summary>
    ''' The clear button of a popup cell empties that field without opening the field list.
    ''' </summary>
    Private Sub grd_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles grd.popClear

        Me.grd.Text(rowIndex, columnIndex) = ""

    End Sub

End Class
