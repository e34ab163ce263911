' A modal picker for one designer table. It loads the user's designer tables and menus, builds a
' tree whose folders follow the menu paths, and fills a two-column grid with the tables that match
' the selected node. ShowAndReturn passes in the current table name, and Load uses it to preselect
' the tree node and grid row. A grid click copies the table name into the text box and the table's
' menu ids into m_sRtId. OK turns the typed name back into a table id through the table collection
' loaded at startup, and only an OK result writes the three values back to the caller.
Option Compare Text
Option Strict Off
Option Explicit On
Friend Class frmDgn_RuleUpd_Table
    Inherits BaseDialogForm
	
	''' <summary>
	''' These three fields carry the dialog's input and output; ShowAndReturn copies them back to
	''' the caller only when the result is OK.
	''' </summary>
	Private m_iDtId As Integer
	Private m_sDtName As String
    ''' <summary>
    ''' Holds the pipe-separated menu ids from grid column 2 of the last clicked row, or the
    ''' caller's value if no row was clicked.
    ''' </summary>
    Private m_sRtId As String
	
    ''' <summary>
    ''' Load replaces this with the user's designer tables; its items are read both as cPureDt and
    ''' as ESDBTable, by name or by index.
    ''' </summary>
    Private m_oTabs As New ESDBTables
    Private m_oMenu As New cMenus
	
	''' <summary>
	''' Pipe-joined ids of every menu item, appended in InitTree and never reset, so it depends on
	''' InitTree running once per form.
	''' </summary>
	Private m_sRtIds As String
	
	''' <summary>
	''' Each number is appended to m_csNodKeyPreEX to form the key of a root tree node.
	''' </summary>
	Private Enum CESEnum_TreeNode
		NodAll = 1 '所有表
		NodOuter = 2 '外部表
		NodSys = 3 '系统表
		NodIndep = 4 '独立表
		NodTmp = 5 '临时表
	End Enum
	
    ''' <summary>
    ''' The values are stored before ShowDialog so Load can preselect them; on Cancel or close the
    ''' caller's variables are left untouched.
    ''' </summary>
    Public Function ShowAndReturn(ByRef iDtId As Integer, ByRef sDtName As String, ByRef sRtId As String) As System.Windows.Forms.DialogResult
        m_iDtId = iDtId
        m_sDtName = sDtName
        m_sRtId = sRtId


        ShowAndReturn = ShowDialog()
        If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then
            iDtId = m_iDtId
            sDtName = m_sDtName
            sRtId = m_sRtId
        End If
    End Function
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub
	
	Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
		
		On Error GoTo ErrorHandler
		
		m_iDtId = 0
		m_sDtName = ""
		
		m_sDtName = txtTb.Text
		' A name that is not in m_oTabs makes this line fail, so control jumps to ErrorHandler,
		' which reports the error, and the dialog stays open.
		m_iDtId = CType(m_oTabs.Item(m_sDtName), cPureDt).Id
		
		If Len(m_sDtName) = 0 Then
			Call ErrorControl.EchoMsg((ResourceControl.LoadResString(1379)))
		End If
		
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.Close()
		
		Exit Sub
ErrorHandler: 
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
	End Sub
	
	Private Sub frmDgn_RuleUpd_Table_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
		Dim oTb As ESDBTable
		Dim sTmp() As String
		Dim nodRe As System.Windows.Forms.TreeNode
		Dim sRtId As String
		Dim RowNo As Integer
		
		On Error GoTo ErrorHandler
		
        ' The tables must be loaded before the grid and tree are built, because every later lookup
        ' and filter reads m_oTabs.
        m_oTabs = SimpleQry.GetTablesForDesigner(g_newConnState.loginInfo.userId, False, True, False)

		Call InitGrid()
		Call InitTree()
		
		If m_sDtName <> "" Then
			txtTb.Text = m_sDtName
			cmdOk.Enabled = True
			
			oTb = m_oTabs.Item(m_sDtName)
			If Not oTb Is Nothing Then
				
				' MapByRtIds is a pipe-separated list of menu ids; the first id that matches a
				' tree node decides which node is preselected.
				sTmp = Split(oTb.MapByRtIds, "|")
				
				nodRe = Nothing
				For Each sRtId In sTmp
					
					nodRe = tvTb.GetNode(m_csSysTmpl & sRtId)
					If Not nodRe Is Nothing Then
						Exit For
					End If
					
				Next sRtId
				
				'-------------------------------------------------------------
				' 如果没找到，则默认选中目录树的所有表节点
				'-------------------------------------------------------------
				If nodRe Is Nothing Then
					nodRe = tvTb.Nodes.Item(0)
				End If
				
				tvTb.SelectedNode = nodRe
				' Calling the handler directly fills the grid for the chosen node before FindRow
				' searches it; ShowTables clears the grid first, so a second fill only repeats the
				' same rows.
				Call tvTb_AfterSelect(tvTb, New System.Windows.Forms.TreeViewEventArgs(nodRe))
				
				' Searches column 1, which holds table names, and returns a negative row when the
				' name is absent.
				RowNo = grdTb.FindRow(1, m_sDtName)
				If RowNo >= 0 Then
					Call grdTb.SelectedRow(RowNo)
				End If
			End If
		End If
		' The search control is bound only after the grid holds its rows.
		uo_Search.Grid = grdTb
		uo_Search.HideResult()
ExitHandler:
		Exit Sub
ErrorHandler:  
		Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
		' Resuming at ExitHandler clears the error state before the sub leaves.
		Resume ExitHandler
	End Sub
	
	Private Sub InitGrid()
		'-----------------------------------------------------------------------------
		' 初始化Grid的列头
		'-----------------------------------------------------------------------------
		
        grdTb.ClearCols()

        ' Column 1 shows the table name; column 2 has zero width and holds each table's MapByRtIds
        ' for the click handler.
        Call grdTb.AddCol(ResourceControl.LoadResString(CES_RESOURCE_FILE_TABLE_CAPTION, CES_RESOURCE_FILE_TABLE_CAPTION), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.CS_GridEditStyle_Normal, Ocx11.MyGrid.CESEnum_GridColDataType.CES_FIELD_TYPE_STRING, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "")

        Call grdTb.AddCol(cksUserFriendlyName, 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.CS_GridEditStyle_Normal, Ocx11.MyGrid.CESEnum_GridColDataType.CES_FIELD_TYPE_STRING, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "")
    End Sub
	
	Private Sub InitTree()
		'-----------------------------------------------------------------------------
		' 初始化维设置操作TreeView控件
		'-----------------------------------------------------------------------------
		
        Dim arrMnuPath() As String
		
		Dim sPath As String
		
		Dim empty As System.Drawing.Color
		
		' Creates three root nodes. The node captioned by resource 1380 is the one AfterSelect
		' sends to the m_csSTNodSys filter.
		tvTb.AddNode(m_csNodKeyPreEX & CStr(CESEnum_TreeNode.NodAll), ResourceControl.LoadResString(1360), "", m_csImgKeyFolderOpen, "", False, False, False, empty)
		tvTb.AddNode(m_csNodKeyPreEX & CStr(CESEnum_TreeNode.NodOuter), ResourceControl.LoadResString(1380), "", m_csImgKeyFolderOpen, "", False, False, False, empty)
		tvTb.AddNode(m_csNodKeyPreEX & CStr(CESEnum_TreeNode.NodTmp), ResourceControl.LoadResString(1381), "", m_csImgKeyFolderOpen, "", False, False, False, empty)
		
		tvTb.Nodes.Item(0).Expand()
		
		' 初始化菜单
		m_oMenu = SimpleQry.GetMenuOfDesigner(g_newConnState.loginInfo.userId, False, True, False)
		Dim i As Integer
		Dim sName As String
		For i = 0 To m_oMenu.Count - 1
			With m_oMenu.Item(i)
				' Collects every menu id, whether or not a node is added for it below.
				m_sRtIds = CStr(IIf(m_sRtIds = "", .Id, m_sRtIds & "|" & .Id))
				If tvTb.Nodes.Item(m_csSysTmpl & .Id) Is Nothing Then
					' Expects a non-empty Path to have one delimiter at each end, so "|10|20|"
					' becomes "10|20".
					If .Path = "" Then sPath = "" Else sPath = Mid(.Path, 2, Len(.Path) - 2)
					If sPath = "" Then
						sName = ""
					Else
						arrMnuPath = Split(sPath, "|")
						' The last segment names the folder that will hold this item's leaf, for
						' example "20".
						sName = arrMnuPath(UBound(arrMnuPath))
					End If
					Call TmpClass(.Id, .Name, sName, .Menu, sPath, .MenuPath)
				End If
			End With
		Next 
		tvTb.SelectedNode = tvTb.Nodes.Item(m_csNodKeyPreEX & CStr(CESEnum_TreeNode.NodAll))
	End Sub
	
	
	''' <summary>
	''' Adds one leaf for a menu item, creating any missing folder nodes along its path under the
	''' temporary-tables root. Folders are keyed by path segment, so items that share segments share
	''' folders.
	''' </summary>
	Private Sub TmpClass(ByVal key As String, ByVal text As String, ByVal fKey As String, ByVal menu As String, ByVal menuPath As String, ByVal fullPath As String)
		'-----------------------------------------------------------------------------
		' 用于为Tree添加临时表节点
		'-----------------------------------------------------------------------------
		
		Dim arrMnuPath() As String
		Dim i As Short
		
		Dim arrFullPath() As String
		
		Dim sFullPath As String
		Dim parentKey As String

        If fKey = "" Then
            ' Items without a path hang directly under the temporary-tables root.
            tvTb.AddNode(m_csNodKeyPreTmp & key, text, m_csNodKeyPreEX & CStr(CESEnum_TreeNode.NodTmp), m_csImgKeyPnLeaf, "")
        Else
            parentKey = m_csNodKeyPreMn & fKey

            If tvTb.GetNode(parentKey) Is Nothing Then
                If menuPath = "" Then
                    tvTb.AddNode(parentKey, menu, m_csNodKeyPreEX & CStr(CESEnum_TreeNode.NodTmp), m_csImgKeyFolderOpen, "")
                    tvTb.AddNode(m_csNodKeyPreTmp & key, text, parentKey, m_csImgKeyPnLeaf, "")
                Else

                    ' For menuPath "10|20" and fullPath "Sales|Orders", this creates folder 10
                    ' "Sales" under the root and folder 20 "Orders" under folder 10, then puts the
                    ' leaf under folder 20.
                    arrMnuPath = Split(menuPath, "|")
                    arrFullPath = Split(fullPath, "|")

                    sFullPath = m_csNodKeyPreEX & CStr(CESEnum_TreeNode.NodTmp)
                    ' Segments that already exist are reused. fullPath needs at least as many
                    ' segments as menuPath, because captions are taken by the same index.
                    For i = 0 To UBound(arrMnuPath)
                        If tvTb.GetNode(m_csNodKeyPreMn & arrMnuPath(i)) Is Nothing Then
                            tvTb.AddNode(m_csNodKeyPreMn & arrMnuPath(i), arrFullPath(i), sFullPath, m_csImgKeyFolderOpen, "")
                        End If
                        ' Each following segment is parented under this one, whether it was just
                        ' created or already existed.
                        sFullPath = m_csNodKeyPreMn & arrMnuPath(i)
                    Next i

                    tvTb.AddNode(m_csNodKeyPreTmp & key, text, parentKey, m_csImgKeyPnLeaf, "")
                End If
            Else
                ' The parent folder already exists, so its ancestors do too and only the leaf is
                ' added.
                tvTb.AddNode(m_csNodKeyPreTmp & key, text, parentKey, m_csImgKeyPnLeaf, "")
            End If
        End If
    End Sub
	
    Private Sub grdTb_DblClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles grdTb.MouseDoubleClick

        '-----------------------------------------------------------------------------
        ' 列表双击事件的处理
        '-----------------------------------------------------------------------------

        txtTb.Text = grdTb.Text(grdTb.CurrentRowIndex, 1)
        ' Runs the same name-to-id resolution and close as the OK button.
        Call cmdOk_Click(cmdOk, New System.EventArgs())

    End Sub

    Private Sub grdTb_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdTb.CellClick
        ' A RowIndex of -1 is a header click, and an empty grid has no row to read.
        If grdTb.RowCount = 0 OrElse e.RowIndex < 0 Then
            Exit Sub
        End If

        '-----------------------------------------------------------------------------
        ' 列表单击事件的处理
        '-----------------------------------------------------------------------------

        txtTb.Text = grdTb.Text(e.RowIndex, 1)
        ' Stores the table's menu-id list, not a single id.
        m_sRtId = grdTb.Text(e.RowIndex, 2)

        cmdOk.Enabled = True

    End Sub

    Private Sub tvTb_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvTb.AfterSelect
		
		' Dispatches on caption text, so a menu node whose caption equals one of these resource
		' strings gets the fixed filter; every other node is filtered by its menu ids.
		Select Case e.Node.Text
			Case ResourceControl.LoadResString(1360) '所有表
				Call ShowTables(m_csSTNodAll)
			Case ResourceControl.LoadResString(1389) '外部表
				Call ShowTables(m_csSTNodOut)
			Case ResourceControl.LoadResString(1380) '系统表
				Call ShowTables(m_csSTNodSys)
			Case ResourceControl.LoadResString(1382) '独立表
				Call ShowTables(m_csSTNodInd)
			Case Else
				Call ShowTables(m_csSTByNode, e.Node)
		End Select
	End Sub
	
	''' <summary>
	''' Rebuilds the columns, empties the rows, then adds one row per table that passes the filter
	''' named by sType; node is used only by m_csSTByNode.
	''' </summary>
	Private Sub ShowTables(ByVal sType As String, Optional ByVal node As System.Windows.Forms.TreeNode = Nothing)
		' 显示表
		Dim i As Integer
		Dim iRowCount As Integer
		
		Dim tmpMnuPath As String
		
        ' 清空表列表并重新设立表头
        With grdTb
            .ClearCols()

            Call .AddCol(ResourceControl.LoadResString(CES_RESOURCE_FILE_TABLE_CAPTION, CES_RESOURCE_FILE_TABLE_CAPTION), 200, Ocx11.MyGrid.CESEnum_GridColEditStyle.CS_GridEditStyle_Normal, Ocx11.MyGrid.CESEnum_GridColDataType.CES_FIELD_TYPE_STRING, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "")

            Call .AddCol(cksUserFriendlyName, 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.CS_GridEditStyle_Normal, Ocx11.MyGrid.CESEnum_GridColDataType.CES_FIELD_TYPE_STRING, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "")

            ' 清空数据Grid的所用行
            .RowCount = 0
        End With
		
		iRowCount = m_oTabs.Count
		' With no tables, the grid is left with headers and no rows.
		If iRowCount = 0 Then Exit Sub
		
		With m_oTabs
			Select Case sType
				Case m_csSTNodAll
					
					' Every table is listed, so the row count is set once instead of growing per
					' match.
					grdTb.RowCount = iRowCount
					
					For i = 0 To iRowCount - 1
						grdTb.Text(i, 1) = CType(.Item(i), cPureDt).Name
						grdTb.Text(i, 2) = CType(.Item(i), ESDBTable).MapByRtIds
					Next i
					
                ' Rows added here fill both columns, so clicking one sets m_sRtId to the table's
                ' menu ids.
                Case m_csSTNodSys ' 系统表, 实际上只显示 字段来源为DB的表
					
					For i = 0 To iRowCount - 1
                        ' Only tables with a non-empty FdsName are listed.
                        If CType(.Item(i), cPureDt).FdsName <> "" Then
                            grdTb.RowCount += 1

                            grdTb.Text(grdTb.RowCount - 1, 1) = CType(.Item(i), cPureDt).Name
                            grdTb.Text(grdTb.RowCount - 1, 2) = CType(.Item(i), ESDBTable).MapByRtIds
                        End If
					Next i
					
				Case m_csSTByMnu ' 根据菜单过滤
					
					For i = 0 To iRowCount - 1
						If PubFunc.SetsHasIntersection(m_sRtIds, CType(.Item(i), ESDBTable).MapByRtIds, "|") Then
                            grdTb.RowCount += 1
                            grdTb.Text(grdTb.RowCount - 1, 1) = CType(.Item(i), cPureDt).Name
                            grdTb.Text(grdTb.RowCount - 1, 2) = CType(.Item(i), ESDBTable).MapByRtIds
                        End If
					Next i
				Case m_csSTByNode ' 根据节点过滤
					
					' A node without children is a menu leaf and matches on its own id; a folder
					' matches on the ids of every menu item under it.
					If node.Nodes.Count = 0 Then '叶子节点
						For i = 0 To iRowCount - 1
							' Wrapping both sides in pipes makes only whole ids match: with node
							' id 1, the list "3|12" becomes "|3|12|", which has no "|1|", while id
							' 12 matches.
							If InStr("|" & CType(.Item(i), ESDBTable).MapByRtIds & "|", "|" & Mid(node.Name, 2) & "|", CompareMethod.Text) > 0 Then
                                grdTb.RowCount += 1

                                grdTb.Text(grdTb.RowCount - 1, 1) = CType(.Item(i), cPureDt).Name
                                grdTb.Text(grdTb.RowCount - 1, 2) = CType(.Item(i), ESDBTable).MapByRtIds
                            End If
						Next i
					Else '中间节点
						' GetRtIdsFromMenu reads tvTb.CurrentNode rather than the node parameter,
						' so it relies on the selected node being the one being shown.
						tmpMnuPath = GetRtIdsFromMenu()
						For i = 0 To iRowCount - 1
							If PubFunc.SetsHasIntersection(tmpMnuPath, CType(.Item(i), ESDBTable).MapByRtIds, "|") Then
                                grdTb.RowCount += 1
                                grdTb.Text(grdTb.RowCount - 1, 1) = CType(.Item(i), cPureDt).Name
                                grdTb.Text(grdTb.RowCount - 1, 2) = CType(.Item(i), ESDBTable).MapByRtIds
                            End If
						Next i
					End If
			End Select
		End With
	End Sub
	
	''' <summary>
	''' Collects the ids of the menu items under the current folder node, using the node's Name
	''' after its first character as the path segment to look for.
	''' </summary>
	Private Function GetRtIdsFromMenu() As String
		'------------------------------------------------------------------
		'根据菜单过滤表
		'------------------------------------------------------------------
        Dim sRtIds As String
        Dim i As Integer

        sRtIds = ""
		With m_oMenu
			For i = 0 To .Count - 1
				With .Item(i)
					' A menu item matches when its Path equals that segment or contains it between
					' pipes; for example, segment 20 matches Path "|10|20|".
					If Mid(tvTb.CurrentNode().Name, 2) = .Path Or InStr(1, .Path, "|" & Mid(tvTb.CurrentNode().Name, 2) & "|") > 0 Then
						sRtIds = CStr(IIf(sRtIds = "", .Id, sRtIds & "|" & .Id))
					End If
				End With
			Next i
        End With

        ' Returns an empty string when no menu item matches, so the intersection test then has no
        ' ids to match.
        Return sRtIds

    End Function
End Class
