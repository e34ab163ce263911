' Builds the field grid of the table design dialog, fills the data-type dropdown list from the
' data domains, opens the field property dialog, and reacts to tree selections.
' InitGrdFld_SetDataTypeCbo loads m_oDDs and appends names to m_arrFldType, which InitGrdFld
' attaches to the data-type column, so it needs to run first for that dropdown to have entries.
' FldProp writes dialog results back into the grid row, the tree node and m_oState. tv_AfterSelect
' records the selected node in m_oState, switches tab pages through ShowTab, rebuilds menus and
' toolbar, and checks field data types against m_oDDs. m_bMonitorChange is held False while these
' methods update the controls and is set True afterwards.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESCore3
Imports Ocx11
Imports ESRule12
Imports ESDm12
Imports System.Windows.Forms

Partial Friend Class frmDgn_Tables
    Inherits BaseDialogForm

    'Treeview

    Private Sub InitGrdFld(ByRef t As ESRtTable)

        ' Column positions follow the order of the AddCol calls, and later code reads and writes
        ' columns by CESEnum_Fld values. Each conditional branch adds exactly two columns, so
        ' every later column keeps the same position whichever branch runs.
        With grdFld
            .ClearCols()
            .AddCol(LoadResString("Sequence"), 60, MyGrid.CESEnum_GridColEditStyle.Num, , DataGridViewContentAlignment.MiddleCenter)
            ' On linked-server tables the column name cell uses the Normal edit style; on other
            ' tables it uses Text.
            .AddCol(LoadResString("Column Name"), 100, IIf(t.InLinkServer, MyGrid.CESEnum_GridColEditStyle.Normal, MyGrid.CESEnum_GridColEditStyle.Text), , DataGridViewContentAlignment.MiddleCenter)
            .AddCol(LoadResString("Field Length"), 60, MyGrid.CESEnum_GridColEditStyle.Text, , DataGridViewContentAlignment.MiddleCenter)
            If Not t.InLinkServer Then
                .AddCol(LoadResString("Data Type"), 120, MyGrid.CESEnum_GridColEditStyle.DropdownList, , DataGridViewContentAlignment.MiddleCenter)
                .AddCol(LoadResString("Can be NULL"), 0, MyGrid.CESEnum_GridColEditStyle.Normal, , DataGridViewContentAlignment.MiddleCenter)
            Else
                .AddCol(LoadResString("Scale"), 0, MyGrid.CESEnum_GridColEditStyle.Normal, , DataGridViewContentAlignment.MiddleCenter)
                .AddCol(LoadResString("Data Type(Need Redesign)"), 120, MyGrid.CESEnum_GridColEditStyle.Normal, , DataGridViewContentAlignment.MiddleCenter)
            End If

            .AddCol(LoadResString("Decimal Places"), 60, MyGrid.CESEnum_GridColEditStyle.Num, , DataGridViewContentAlignment.MiddleCenter)

            .AddCol(LoadResString("Input Mode"), 90, MyGrid.CESEnum_GridColEditStyle.Num, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol(LoadResString("Max/Min Characters"), 60, MyGrid.CESEnum_GridColEditStyle.Num, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol(LoadResString("Max/Min Characters Policy"), 90, MyGrid.CESEnum_GridColEditStyle.Num, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol(LoadResString("Default Values"), 120, MyGrid.CESEnum_GridColEditStyle.eStylePopup, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol(LoadResString("Required"), 80, MyGrid.CESEnum_GridColEditStyle.eStyleCheckBox, , DataGridViewContentAlignment.MiddleCenter)

            If t.Style = CESEnum_TabStyle.Appendix Then
                .AddCol(LoadResString("FontBold"), 0, MyGrid.CESEnum_GridColEditStyle.Normal, , DataGridViewContentAlignment.MiddleCenter)
                .AddCol(LoadResString("FontBold_en", "FontBold"), 0, MyGrid.CESEnum_GridColEditStyle.DropdownList, , DataGridViewContentAlignment.MiddleCenter)
            Else
                .AddCol(LoadResString("Multi-Line Column"), 60, MyGrid.CESEnum_GridColEditStyle.eStyleCheckBox, , DataGridViewContentAlignment.MiddleCenter)
                .AddCol(LoadResString("Multi-Line Column_en", "Multi-Line Column"), 60, MyGrid.CESEnum_GridColEditStyle.eStyleDropDown, , DataGridViewContentAlignment.MiddleCenter)
            End If

            .AddCol(LoadResString("Amount Length"), 90, MyGrid.CESEnum_GridColEditStyle.eStyleCheckBox, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol(LoadResString("Decimal Places (BUD)", "Decimal Places"), 90, MyGrid.CESEnum_GridColEditStyle.eStyleCheckBox, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol(LoadResString("Check-box Output"), 120, MyGrid.CESEnum_GridColEditStyle.eStylePopup, , DataGridViewContentAlignment.MiddleCenter)

            ' Four uncaptioned, zero-width columns occupy these positions so the columns after
            ' them stay at fixed indexes.
            .AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.Normal, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.Normal, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.Normal, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.Normal, , DataGridViewContentAlignment.MiddleCenter)

            .AddCol(LoadResString("Site"), 120, MyGrid.CESEnum_GridColEditStyle.eStyleText, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol(LoadResString("Default Site"), 80, MyGrid.CESEnum_GridColEditStyle.eStyleText, , DataGridViewContentAlignment.MiddleCenter)
            .AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.Normal, , DataGridViewContentAlignment.MiddleCenter)

            .AddCol(LoadResString("Repeated Occurence", "Repeated Occurence(DEL)"), 120, MyGrid.CESEnum_GridColEditStyle.eStylePopup, , DataGridViewContentAlignment.MiddleCenter)

            ' Clears any rows left from a previously shown table before the grid is filled again.
            .RowCount = 0
            ' The column is looked up by the same localized caption that was passed to AddCol.
            .Columns(LoadResString("Sequence")).Frozen = True
            ' The type list is attached only when the data-type column was added as a
            ' DropdownList, which happens only for tables outside a linked server.
            If Not t.InLinkServer Then Call grdFld.SetDropDown(CESEnum_Fld.DataType, m_arrFldType)
        End With


    End Sub
    Private Sub InitGrdFld_SetDataTypeCbo()
        Dim f As ESDataDomain
        Dim id As Integer

        Try
            ' If loading the domains fails, the error is reported and m_arrFldType is left as it
            ' was.
            m_oDDs = SimpleQry.GetDataDomains
        Catch ex As Exception
            EchoError(ex, -1, "", 0)
            Exit Sub
        End Try
        ' Entries are appended without clearing m_arrFldType, and an empty domain collection adds
        ' nothing.
        For id = 0 To m_oDDs.Count - 1
            f = m_oDDs.Item(id)
            ' Signature domains are skipped while g_iFeature is below 5, and identity domains are
            ' never offered as a field type.
            If f.IsSignature And (g_iFeature < 5) Then Continue For
            If Not f.IsIdentity Then m_arrFldType.Add(New CboItem(f.Name, f.Name))
            f = Nothing
        Next
    End Sub
    Private Sub FldProp(ByVal fldName As String, Optional ByRef tabIndex As Integer = 0)
        Dim i As Integer
        Dim fld As ESRtField
        Dim frm As frmDgn_FldProp

        tv.Focus()
        grdFld.Focus()
        fld = m_oTab.Fields.Item(fldName)
        ' Err.Raise passes the failure to the caller when no field has this name, so the dialog
        ' never opens for an unknown name.
        If fld Is Nothing Then Err.Raise(-1, , ErrMsg(36090, fldName))

        frm = New frmDgn_FldProp
        If frm.ShowAndReturn(fld, m_oTab, m_oTabs, tabIndex) = Windows.Forms.DialogResult.OK Then
            m_bMonitorChange = False

            For i = 0 To grdFld.RowCount - 1
                ' Rows are matched on the hidden field-id cell, whose text is compared with the
                ' numeric Id under Option Strict Off; only the first match is refreshed.
                If grdFld.Text(i, CESEnum_Fld.FldId) = fld.Id Then
                    SetForm_TabFld1Row(i, fld)
                    Exit For
                End If
            Next

            ' A rename also changes the tree node caption and rebuilds the order and group pages,
            ' which list fields by name.
            If frm.m_bNameChanged Then
                'Update treeview
                tv.GetNode(NodeKey(CESEnum_tvType.Fld, fld.Id)).Text = fld.Name
                ' Keeps the stored selection caption in step when the renamed field is the
                ' selected node.
                If m_oState.ItemKey = NodeKey(CESEnum_tvType.Fld, fld.Id) Then m_oState.ItemText = fld.Name
                SetForm_InitTabOrd(m_oTab)
                SetForm_initTabGrp(m_oTab)
            End If
            m_bMonitorChange = True

            ' The Or keeps the flag True once any earlier edit set it, so several dialogs in a row
            ' accumulate.
            m_bTabRngChanged = (m_bTabRngChanged Or frm.m_bRngChanged Or frm.m_bNameChanged)
            m_bSaveOccured = True
        End If

        frm = Nothing
        fld = Nothing

    End Sub


    Private Sub tv_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tv.MouseUp
        On Error GoTo errH
        If e.Button = Windows.Forms.MouseButtons.Right Then
        End If

Exit Sub
errH:
        ' Errors here are reported with the form caption as title.
        EchoError(Err.Number, Err.Description, Me.Text, True)

    End Sub

    Private Sub tv_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        Dim bDiffTab As Boolean
        Dim t As CESEnum_tvType
        Dim itmKey As String = ""
        Dim s As String
        Dim menus() As ToolStripMenuItem
        Dim i, nSel As Integer
        Dim o As CESEnum_tvType
        Dim dd As ESDataDomain
        Dim sTabToOpen As String
        Dim sItemText As String = ""
        Dim sInValidDDs As String

        On Error GoTo errH

        ' The previous node type is saved before m_oState is overwritten, because the rule at the
        ' end of the tab choice compares old and new types.
        o = m_oState.NodType
        m_bMonitorChange = False

        sItemText = e.Node.Text

        ' The node Name encodes both the node type and the item key, and both are split out of it
        ' here.
        SplitNodeKey_(e.Node.Name, t, itmKey)
        m_oState.NodType = t
        m_oState.NodKey = e.Node.Name
        m_oState.ItemKey = itmKey
        m_oState.ItemText = sItemText

        'Check if open another tab
        sTabToOpen = ""
        ' nSel holds the tab page to show, with -1 meaning no switch: table 0, fields 1, tables 2,
        ' groups 3, order 4.
        nSel = -1
        If t = CESEnum_tvType.Tables Then
            nSel = 2
            SearchBoxTables.Reset()
        ElseIf t = CESEnum_tvType.Table Then
            nSel = 0
            sTabToOpen = e.Node.Text
        ElseIf t = CESEnum_tvType.Flds Then
            nSel = 1
            sTabToOpen = e.Node.Parent.Text
            SearchBoxFlds.Reset()
        ElseIf t = CESEnum_tvType.Fld Then
            ' A field node sits two levels under its table node (table, fields folder, field), so
            ' its grandparent text is the table name.
            sTabToOpen = e.Node.Parent.Parent.Text
            If tabs.SelectedIndex <> CESEnum_TabName.Flds Then nSel = 1
        ElseIf t = CESEnum_tvType.Grp Then
            nSel = 3
            sTabToOpen = e.Node.Parent.Text
        ElseIf t = CESEnum_tvType.Ord Then
            nSel = 4
            sTabToOpen = e.Node.Parent.Text
        End If

        bDiffTab = False
        ' bDiffTab is True when a table is named and either none is loaded or the loaded one has
        ' another name.
        If sTabToOpen <> "" Then
            If m_oTab Is Nothing Then
                bDiffTab = True
            ElseIf m_oTab.Name <> sTabToOpen Then
                bDiffTab = True
            End If
        End If
        ' Example: the fields page is already showing for table A and a field of table B is
        ' clicked; nSel stays -1 from the check above, so this line sets it to 1 and table B is
        ' loaded.
        If t = CESEnum_tvType.Fld And nSel = -1 And bDiffTab Then nSel = 1 'When is only the table changed
        If o = CESEnum_tvType.Fld And t = CESEnum_tvType.Flds And Not bDiffTab Then nSel = -1 'When collapse a fld to its parent and if the parent is current table, do not move the focus to parent.

        If nSel >= 0 Then ShowTab(nSel, bDiffTab, sTabToOpen)

        If t = CESEnum_tvType.Fld Then
            ' A field node's item key is its numeric id, used to select the matching grid row.
            SetRow_GrdFldById(CInt(itmKey))
        End If

        'Popup menu, toolbar
        ReDim menus(9)
        ' Two menu sets, the tree action submenu and the context popup, are both adjusted from the
        ' same spec string s.
        menus(0) = _mnuTreePop_0
        menus(1) = _mnuTreePop_1
        menus(2) = _mnuTreePop_2
        menus(3) = _mnuTreePop_3
        menus(4) = _mnuTreePop_4
        menus(5) = _mnuTreePop_5
        menus(6) = _mnuTreePop_6
        menus(7) = _mnuTreePop_7
        menus(8) = _mnuTreePop_8
        menus(9) = _mnuTreePop_9

        ' The spec for this node type comes from m_arrTreePopup; the Replace calls below swap one
        ' menu-entry pair in it for another before the menus are built.
        s = m_arrTreePopup(CInt(m_oState.NodType))
        'Do not allow "Change Open Fields to Column" if it is File on File System 
        If t = CESEnum_tvType.Table Then
            ' A disabled Edit toolbar button marks the read-only case, which substitutes the Save
            ' As entry; otherwise the Edit entry is substituted.
            If Not tb.Items(Lan.Lookup("Edit")).Enabled Then 'This varible is only for readyonly
                s = Replace(s, mnuTreeMenu.Name & "." & LoadResString(46198) & LoadResString(46202) & mnuTreeMenu.Name & "." & LoadResString(46203), _
                    mnuTreeMenu.Name & "." & Lan.Lookup("Save As") & LoadResString(46202) & mnuTreeMenu.Name & "." & Lan.Lookup("Save As"))
            Else
                s = Replace(s, mnuTreeMenu.Name & "." & LoadResString(46198) & LoadResString(46200) & mnuTreeMenu.Name & "." & LoadResString(46201), _
                    mnuTreeMenu.Name & "." & Lan.Lookup("Edit") & LoadResString(46200) & mnuTreeMenu.Name & "." & Lan.Lookup("Edit"))
            End If
            'Only show "Reoder Table" if there is at least one table
            If m_oTabs.Count <= 0 Then
                ' With no tables loaded, the entry is swapped for the Emptytable one.
                s = Replace(s, mnuTreeMenu.Name & "." & LoadResString(46204) & LoadResString(46206) & mnuTreeMenu.Name & "." & LoadResString(46207), _
                    mnuTreeMenu.Name & "." & Lan.Lookup("Emptytable") & LoadResString(46206) & mnuTreeMenu.Name & "." & Lan.Lookup("Emptytable"))
            End If
        End If
        'Only show "Save field to other table" when having more than one field
        If t = CESEnum_tvType.Fld AndAlso m_oTab.Fields.Count < 2 Then
            ' AndAlso means m_oTab.Fields is read only for field nodes, and the swap applies to a
            ' table with fewer than two fields.
            s = Replace(s, mnuTreeMenu.Name & "." & LoadResString(46208) & LoadResString(46209) & mnuTreeMenu.Name & "." & LoadResString(46210), _
                mnuTreeMenu.Name & "." & Lan.Lookup("Save Column,") & LoadResString(46209) & mnuTreeMenu.Name & "." & Lan.Lookup("Save Column,"))
        End If
        AdjustMenu(s, menus, mnuTreeAction.DropDownItems.Count)
        ReDim menus(9)
        menus(0) = mnuTreePop0
        menus(1) = mnuTreePop1
        menus(2) = mnuTreePop2
        menus(3) = mnuTreePop3
        menus(4) = mnuTreePop4
        menus(5) = mnuTreePop5
        menus(6) = mnuTreePop6
        menus(7) = mnuTreePop7
        menus(8) = mnuTreePop8
        menus(9) = mnuTreePop9

        AdjustMenu(s, menus, mnuTreeMenu.Items.Count)


        'Toolbar
        s = m_arrToolbar(m_oState.NodType)
        ' The toolbar buttons come from m_arrToolbar for the same node type, independently of the
        ' menu spec.
        Call AdjustToolBar(s, tb)

        'check if table fields have valid Data Domain
        sInValidDDs = ""
        ' For a non-linked table, each grid row's data type is looked up in m_oDDs; all unknown
        ' ones are joined with the localized "and" into a single message, e.g. rows Qty and Note
        ' give one message naming both.
        If t = CESEnum_tvType.Flds Then
            If Not m_oTab.InLinkServer Then
                For i = 0 To grdFld.RowCount - 1
                    dd = m_oDDs.Item(grdFld.Text(i, CESEnum_Fld.DataType))
                    If dd Is Nothing Then
                        AppItemToList(grdFld.Text(i, CESEnum_Fld.FldName), sInValidDDs, Lan.Lookup("and"), False)
                    End If
                Next
                dd = Nothing
                If sInValidDDs <> "" Then EchoMsg(ErrMsg(35994, sInValidDDs))
            End If

            ' With several grid rows selected, the menu state is recomputed by MultiMenuStatus
            ' after the normal adjustment.
            If grdFld.ChkMultiSelect Then
                MultiMenuStatus()
            End If
        End If

        m_bMonitorChange = True
        Exit Sub
errH:
        ' On this path the reset of m_bMonitorChange above is skipped, so it stays False after an
        ' error.
        EchoError(Err.Number, Err.Description, Lan.Lookup("Error"), True)
    End Sub

End Class
