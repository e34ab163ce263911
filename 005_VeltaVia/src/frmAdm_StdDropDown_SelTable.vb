' Lets the user pick one database table or view from a category tree and a grid, and returns its
' id to the caller. ShowAndReturn stores the caller's filters in fields before showing the dialog,
' because Load reads them. Load calls InitTree, which builds the fixed branches, the view classes
' and the menu categories. Selecting a tree node raises tv_AfterSelect, which parses the node name
' into m_oState and calls ShowTables to refill the grid. OK copies the id from column 2 of the
' current row back through ShowAndReturn. Option Compare Text makes the string comparisons and
' InStr searches below case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Ocx11
Imports BribeNex
Imports ClESRule_x64

Partial Public Class frmAdm_StdDropDown_SelTable
	Inherits VeltaVia.BaseDialogForm

    ''' <summary>
    ''' Set from the caller's tId in ShowAndReturn and searched for in column 2 after the tree
    ''' loads; CmdOk overwrites it with the chosen row's id.
    ''' </summary>
    Private m_sTId As String  '数据库表或视图 Id，反显时要选中此数据库表或视图

    ''' <summary>
    ''' The values 1 to 6 identify the fixed tree branches through TvNodeKey.NodeKey;
    ''' ViewClass_AddToTree uses the literal 6, which equals NodView.
    ''' </summary>
    Private Enum CESEnum_TreeNode
        NodAll = 1
        NodOuter
        NodSys
        NodIndep
        NodTmp
        NodView
    End Enum

    ''' <summary>
    ''' These three flags are passed to both SimpleQry queries; m_bNotQry is passed negated. m_bMap
    ''' also hides the view branch and the new-view button.
    ''' </summary>
    Private m_bNotQry As Boolean
    Private m_bRewriTe As Boolean
    Private m_bMap As Boolean
    ''' <summary>
    ''' Comma-joined ids of every menu item returned in InitTree, in query order; the "外部树数据库表视图"
    ''' case of ShowTables iterates them.
    ''' </summary>
    Private m_sRtIds As String
    ''' <summary>
    ''' Replaced by the query result in InitTree; GetRtIdsFromMenu later scans it to find a
    ''' category's descendants.
    ''' </summary>
    Private m_oMenu As cMenus = New cMenus '菜单集合

    ''' <summary>
    ''' Passed back through ShowAndReturn's ByRef newView whether the dialog ends with OK or Cancel.
    ''' </summary>
    Private m_bNewView As Boolean    '新添加了视图
    ''' <summary>
    ''' Comma-separated id list; every ShowTables branch drops a table whose id PubFunc.ItemExists
    ''' finds in it.
    ''' </summary>
    Private m_sExceptDtIds As String   '排除的数据库表
    ''' <summary>
    ''' When True, tables that are not yet created are hidden; views are always shown.
    ''' </summary>
    Private m_bOnlyCreated As Boolean   '只显示已经建立的

#Region "状态"
    ''' <summary>
    ''' Filled by tv_AfterSelect from the selected node's name; the views branch of ShowTables
    ''' filters on ItemKey.
    ''' </summary>
    Private Structure stateSet

        '节点类型
        Dim NodeType As String

        '节点类型下的具体数据 如 数据库表类型下的具体数据库表
        Dim ItemKey As String


    End Structure

    Dim m_oState As stateSet

#End Region

    ''' <summary>
    ''' 关闭
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' 添加新视图
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub cmdview_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdView.Click
        ' Any error from EditView is reported with the form caption, and the sub then leaves
        ' through ExitHandler.
        On Error GoTo ErrorHandler
        Dim iView As Integer = 0
        Dim sName As String = ""

        ' When EditView returns True, a row holding sName and iView is appended, with True in the
        ' view-flag column. m_bNewView tells the caller that a view was added.
        If CMControl.EditView(iView, sName, True, 0, False) = True Then
            grdSelTable.RowCount = grdSelTable.RowCount + 1
            grdSelTable.SetRow(grdSelTable.RowCount - 1, sName, iView, True)
            m_bNewView = True
        End If

ExitHandler:
        Exit Sub
ErrorHandler:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' 修改视图
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CmdReadView_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdReadView.Click
        Dim iView As Integer
        ' Column 2 holds the table or view id. This button is only made visible when column 3 of
        ' the row marks it as a view.
        iView = grdSelTable.Text(grdSelTable.CurrentRowIndex, 2)

        CMControl.EditView(iView, "")
    End Sub

    ''' <summary>
    ''' 确定
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        ' With an empty grid the result is Cancel, so ShowAndReturn leaves the caller's tId
        ' unchanged.
        If grdSelTable.RowCount > 0 Then
            m_sTId = grdSelTable.Text(grdSelTable.CurrentRowIndex, 2)
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Else
            m_sTId = ""
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End If
        Me.Close()
    End Sub

    ' 保存窗体位置
    Private Sub frmAdm_StdDropDown_SelTable_Close(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.FormClosing
        ' Runs on every close, including Cancel, so the window position is always saved.
        SettingXmlHelper.SaveFormSettingsXml(Me, "", 0)
    End Sub

    ' 加载窗体
    Private Sub frmAdm_StdDropDown_SelTable_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim lRowIndex As Integer

        SettingXmlHelper.LoadFormSettingsXml(Me, "", 0)
        ' Binds the search box to the grid it filters.
        searchBoxSelTable.Grid = grdSelTable

        ' InitTree ends by selecting a node; the resulting AfterSelect fills the grid, so FindRow
        ' can search column 2 for the incoming id. Only a positive index is selected.
        InitTree()
        lRowIndex = grdSelTable.FindRow(2, m_sTId, 0)
        If lRowIndex > 0 Then
            grdSelTable.SelectedRow(lRowIndex)
        End If

        ' In map mode, creating views is not offered.
        cmdView.Visible = Not m_bMap
    End Sub

    Private Sub InitTree()
        On Error GoTo ErrorHandler
        ' The fixed branches are added in this order: All, Outer, Sys, then View with its class
        ' subtree (only when not in map mode), then Tmp. Menu categories are added beneath Tmp.
        tv.AddNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll), _
                       ResourceControl.LoadResString(44906), "", _
                       DesignKey.NodeIcon(), "")
        tv.AddNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodOuter), _
                   ResourceControl.LoadResString(44907), "", DesignKey.NodeIcon(), "")

        tv.AddNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodSys), _
                        ResourceControl.LoadResString(44908), "", _
                        DesignKey.NodeIcon(), "")
        If Not m_bMap Then

            tv.AddNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodView), _
                        ResourceControl.LoadResString(44910), "", _
                        DesignKey.NodeIcon(), "")
            '视图分类
            AddView_Class()
        End If

        tv.AddNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodTmp), _
                        ResourceControl.LoadResString(44911), "", _
                        DesignKey.NodeIcon(), "")

        ' Same flag arguments as the table query in ShowTables, so the categories match the tables
        ' that can be listed.
        m_oMenu = SimpleQry.GetMenuOfDesigner(g_newConnState.loginInfo.userId, Not m_bNotQry, m_bRewriTe, m_bMap)

        Dim i As Integer

        For i = 0 To m_oMenu.Count - 1
            Dim oMenu As CESType_ESMenuItem = m_oMenu.Item(i)
            m_sRtIds = IIf(m_sRtIds = "", oMenu.Id, m_sRtIds & "," & oMenu.Id)
            ' An item already present, for example one created earlier as a parent, is skipped.
            If tv.GetNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll, oMenu.Id)) Is Nothing Then
                Dim sPath As String
                Dim sFKey As String

                If oMenu.Path = "" Then
                    sPath = ""
                Else
                    ' Path is stored with enclosing commas. For example ",3,7," is trimmed to
                    ' "3,7", and its last element "7" becomes the parent key passed to TmpClass.
                    sPath = Mid(oMenu.Path, 2, Len(oMenu.Path) - 2)
                End If

                If sPath = "" Then
                    sFKey = ""
                Else
                    Dim sPaths() As String
                    sPaths = Split(sPath, ",")
                    sFKey = sPaths(UBound(sPaths))
                End If

                TmpClass(oMenu.Id, oMenu.Name, sFKey, oMenu.Menu, sPath, oMenu.MenuPath)
            End If

            oMenu = Nothing
        Next

        ' Setting SelectedNode raises tv.AfterSelect, which fills the grid before Load searches
        ' it.
        tv.SelectedNode = tv.Nodes(TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll, 1))

        Exit Sub
' Errors are reported and the sub ends with whatever nodes were already added.
ErrorHandler:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)

    End Sub

    ''' <summary>
    ''' Places one menu item in the tree. With no parent id it goes directly under Tmp. When the
    ''' parent node exists it goes under that parent. Otherwise the missing parents are created
    ''' first, then the item is added.
    ''' </summary>
    Private Sub TmpClass(ByVal key As String, ByVal name As String, _
                         ByVal fKey As String, ByVal menu As String, ByVal menuPath As String, _
                         ByVal fullPath As String)
        If fKey = "" Then
            tv.AddNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll, key), name, _
                    TvNodeKey.NodeKey(CESEnum_TreeNode.NodTmp), DesignKey.NodeIcon(), "", False, False, False, Nothing)
        Else

            Dim sParentKey As String
            sParentKey = TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll, fKey)

            If tv.GetNode(sParentKey) Is Nothing Then
                ' With no path text, one parent node labelled with the menu text is created under
                ' Tmp.
                If menuPath = "" Then
                    tv.AddNode(sParentKey, menu, TvNodeKey.NodeKey(CESEnum_TreeNode.NodTmp), DesignKey.NodeIcon(), "", False, False, False, Nothing)
                    tv.AddNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll, key), name, sParentKey, DesignKey.NodeIcon(), "", False, False, False, Nothing)
                Else
                    Dim sPaths() As String
                    Dim sFullPaths() As String
                    sPaths = Split(menuPath, ",")
                    sFullPaths = Split(fullPath, ",")

                    Dim sPre As String
                    sPre = TvNodeKey.NodeKey(CESEnum_TreeNode.NodTmp)

                    ' Walks the path from the top, creating each missing node under the previous
                    ' one. For example, path "3,7" with labels "A,B" gives A under Tmp and B under
                    ' A. fullPath must have at least as many entries as menuPath.
                    For i As Integer = 0 To UBound(sPaths)
                        If tv.GetNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll, -1, sPaths(i))) Is Nothing Then
                            tv.AddNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll, -1, sPaths(i)), _
                                       sFullPaths(i), sPre, DesignKey.NodeIcon(), "", False, False, False, Nothing)

                        End If
                        sPre = TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll, -1, sPaths(i))
                    Next

                    tv.AddNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll, key), name, _
                                   sParentKey, DesignKey.NodeIcon(), "", False, False, False, Nothing)
                End If
            Else

                tv.AddNode(TvNodeKey.NodeKey(CESEnum_TreeNode.NodAll, key), name, _
                                sParentKey, DesignKey.NodeIcon(), "", False, False, False, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 显示所有的数据库表
    ''' </summary>
    '''     <param name="sType">数据库类型</param>
    ''' <remarks></remarks>
    Private Sub ShowTables(ByVal sType As String)
        ' Re-queries all designer tables on every node selection, rebuilds the grid, and then
        ' keeps only the rows that the selected branch admits.
        Dim oTables As ESDBTables = New ESDBTables
        Dim oTable As ESDBTable
        Dim sRtIds() As String
        Dim lCount As Integer
        Dim i, j As Integer
        Dim sAllRtIds As String

        Try

            oTables = SimpleQry.GetTablesForDesigner(g_newConnState.loginInfo.userId, Not m_bNotQry, m_bRewriTe, m_bMap)

        Catch oE As Exception
            ' The exception is rethrown as a VB error; ShowTables has no handler, so it reaches
            ' the caller.
            Err.Raise(-1, , oE.Message)
        End Try


        With grdSelTable

            ' Three columns are created. Only the first has width, for the name. The zero-width
            ' second and third hold the id and the view flag. Text addresses these columns as 1, 2
            ' and 3.
            .ClearCols()
            .AddCol("", grdSelTable.Width - 30, MyGrid.CESEnum_GridColEditStyle.EditNormal,
                    MyGrid.CESEnum_GridColDataType.ESCString, DataGridViewContentAlignment.MiddleCenter)

            .AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.EditNormal,
                    MyGrid.CESEnum_GridColDataType.ESCString, DataGridViewContentAlignment.MiddleCenter)

            .AddCol("", 0, MyGrid.CESEnum_GridColEditStyle.EditNormal,
                    MyGrid.CESEnum_GridColDataType.ESCString, DataGridViewContentAlignment.MiddleCenter)


            .RowCount = 0
        End With


        lCount = oTables.Count
        ' An empty result leaves a grid with no rows, and cmdReadView keeps its previous
        ' visibility.
        If lCount = 0 Then
            Exit Sub
        End If

        With oTables
            Select Case sType
                Case "所有数据库表"
                    For i = 0 To lCount - 1
                        If Not PubFunc.ItemExists(.Item(i).Id, m_sExceptDtIds) Then
                            ' A row is dropped only when it is not created, m_bOnlyCreated is set
                            ' and it is not a view. For example, Created=False,
                            ' m_bOnlyCreated=True gives hidden for a table and shown for a view.
                            If Not (Not .Item(i).Created And m_bOnlyCreated) Or .Item(i).IsView Then
                                grdSelTable.RowCount = grdSelTable.RowCount + 1
                                grdSelTable.Text(grdSelTable.RowCount - 1, 1) = .Item(i).Name
                                grdSelTable.Text(grdSelTable.RowCount - 1, 2) = .Item(i).Id
                                grdSelTable.Text(grdSelTable.RowCount - 1, 3) = .Item(i).IsView
                            End If
                        End If

                    Next i
                Case "外部数据库"
                    For i = 0 To lCount - 1
                        ' External tables are those with a non-empty FdsName that are not views;
                        ' the created filter is not applied here.
                        If Not .Item(i).FdsName = "" And Not .Item(i).IsView Then
                            If Not PubFunc.ItemExists(.Item(i).Id, m_sExceptDtIds) Then
                                grdSelTable.RowCount = grdSelTable.RowCount + 1
                                grdSelTable.Text(grdSelTable.RowCount - 1, 1) = .Item(i).Name
                                grdSelTable.Text(grdSelTable.RowCount - 1, 2) = .Item(i).Id
                                grdSelTable.Text(grdSelTable.RowCount - 1, 3) = .Item(i).IsView
                            End If
                        End If
                    Next i

                Case "独立型数据库表"
                    For i = 0 To lCount - 1
                        ' Only BuiltIn tables qualify; the created filter is not applied here
                        ' either.
                        If .Item(i).BuiltIn Then
                            If Not PubFunc.ItemExists(.Item(i).Id, m_sExceptDtIds) Then
                                grdSelTable.RowCount = grdSelTable.RowCount + 1
                                grdSelTable.Text(grdSelTable.RowCount - 1, 1) = .Item(i).Name
                                grdSelTable.Text(grdSelTable.RowCount - 1, 2) = .Item(i).Id
                                grdSelTable.Text(grdSelTable.RowCount - 1, 3) = .Item(i).IsView
                            End If
                        End If
                    Next
                Case "视图"

                    For i = 0 To lCount - 1
                        Dim bOk As Boolean
                        ' Only views are listed under the view node.
                        If .Item(i).IsView Then

                            ' ItemKey is the text after the first colon of the selected node's
                            ' name. When it is empty, every view is listed.
                            If m_oState.ItemKey <> "" Then

                                ' The view's class path must contain ",key,". For example,
                                ' ViewClassPath ",2,5," matches ItemKey 2 or 5, so a view also
                                ' appears under its ancestor classes.
                                If InStr(.Item(i).ViewClassPath, "," & m_oState.ItemKey & ",") <= 0 Then
                                    bOk = False
                                Else
                                    bOk = True
                                End If
                            Else
                                bOk = True
                            End If

                            If bOk Then
                                If Not PubFunc.ItemExists(.Item(i).Id, m_sExceptDtIds) Then
                                    grdSelTable.RowCount = grdSelTable.RowCount + 1
                                    grdSelTable.Text(grdSelTable.RowCount - 1, 1) = .Item(i).Name
                                    grdSelTable.Text(grdSelTable.RowCount - 1, 2) = .Item(i).Id
                                    grdSelTable.Text(grdSelTable.RowCount - 1, 3) = .Item(i).IsView
                                End If

                            End If

                        End If

                    Next


                Case "外部树数据库表视图"
                    ' Rows are listed per menu id in m_sRtIds order, so a table mapped to several
                    ' ids appears once for each.
                    sRtIds = Split(m_sRtIds, ",")

                    For i = 0 To UBound(sRtIds)
                        For j = 0 To lCount - 1
                            ' Both sides are wrapped in commas so only whole ids match. For
                            ' example, "12,30" becomes ",12,30,", which contains ",30," but not
                            ' ",3,".
                            If InStr("," & oTables.Item(j).MapByRtIds & ",", "," & sRtIds(i) & ",") > 0 Then

                                If Not PubFunc.ItemExists(.Item(j).Id, m_sExceptDtIds) Then
                                    If Not (Not .Item(j).Created And m_bOnlyCreated) Or .Item(j).IsView Then
                                        grdSelTable.RowCount = grdSelTable.RowCount + 1
                                        grdSelTable.Text(grdSelTable.RowCount - 1, 1) = .Item(j).Name
                                        grdSelTable.Text(grdSelTable.RowCount - 1, 2) = .Item(j).Id
                                        grdSelTable.Text(grdSelTable.RowCount - 1, 3) = .Item(j).IsView
                                    End If
                                End If

                            End If
                        Next j

                    Next i

                Case "分类"


                    ' A leaf category matches tables on its own id, which is the node name minus
                    ' its first character.
                    If tv.CurrentNode.Nodes.Count = 0 Then
                        For j = 0 To lCount - 1
                            If InStr("," & oTables.Item(j).MapByRtIds & ",", "," & Mid(tv.CurrentNode.Name, 2) & ",") > 0 Then
                                If Not PubFunc.ItemExists(.Item(j).Id, m_sExceptDtIds) Then
                                    If Not (Not .Item(j).Created And m_bOnlyCreated) Or .Item(j).IsView Then
                                        grdSelTable.RowCount = grdSelTable.RowCount + 1
                                        grdSelTable.Text(grdSelTable.RowCount - 1, 1) = .Item(j).Name
                                        grdSelTable.Text(grdSelTable.RowCount - 1, 2) = .Item(j).Id
                                        grdSelTable.Text(grdSelTable.RowCount - 1, 3) = .Item(j).IsView
                                    End If
                                End If
                            End If
                        Next j
                    Else

                        '有子分类，注意：放弃了对彼此有关联的数据库表只显示在关联的子分类下

                        sAllRtIds = GetRtIdsFromMenu()
                        ' A category with children lists tables mapped to itself or any
                        ' descendant. The ids come from the menu paths rather than from the tree.
                        sRtIds = Split(sAllRtIds, ",")

                        For i = 0 To lCount - 1
                            For j = 0 To UBound(sRtIds)
                                If InStr("," & .Item(i).MapByRtIds & ",", "," & sRtIds(j) & ",") > 0 Then
                                    If Not PubFunc.ItemExists(.Item(i).Id, m_sExceptDtIds) Then
                                        If Not (Not .Item(i).Created And m_bOnlyCreated) Or .Item(i).IsView Then
                                            grdSelTable.RowCount = grdSelTable.RowCount + 1
                                            grdSelTable.Text(grdSelTable.RowCount - 1, 1) = .Item(i).Name
                                            grdSelTable.Text(grdSelTable.RowCount - 1, 2) = .Item(i).Id
                                            grdSelTable.Text(grdSelTable.RowCount - 1, 3) = .Item(i).IsView
                                        End If
                                    End If
                                    ' Stops at the first matching id so that a table mapped to
                                    ' several of these ids is added only once.
                                    Exit For
                                End If
                            Next j
                        Next
                    End If

            End Select
        End With

        If grdSelTable.RowCount = 0 Then
            Exit Sub
        End If

        ' The flag column holds the IsView value; with Option Strict Off it converts to Boolean
        ' for Visible.
        cmdReadView.Visible = grdSelTable.Text(grdSelTable.CurrentRowIndex, 3)

        Me.grdSelTable.AutoResizeColumns()
    End Sub

    ' 点击节点
    Private Sub tv_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        Dim lTmp As Integer
        ' Names with a colon split into a type prefix and an item key; names without one are all
        ' type.
        lTmp = InStr(1, e.Node.Name, ":")
        If lTmp > 0 Then
            m_oState.NodeType = Mid(e.Node.Name, 1, lTmp - 1)
            m_oState.ItemKey = Mid(e.Node.Name, lTmp + 1)
        Else
            m_oState.NodeType = Mid(e.Node.Name, 1)
            m_oState.ItemKey = ""
        End If
        
        Select Case m_oState.NodeType
            Case TvNodeKey.NodeKey(CInt(CESEnum_TreeNode.NodAll))
                ShowTables("所有数据库表")
            Case TvNodeKey.NodeKey(CInt(CESEnum_TreeNode.NodOuter))
                ShowTables("外部数据库")
            Case TvNodeKey.NodeKey(CInt(CESEnum_TreeNode.NodSys))
                ShowTables("独立型数据库表")
            ' This ShowTables type matches no Case, so the grid gets its columns but no rows.
            Case TvNodeKey.NodeKey(CInt(CESEnum_TreeNode.NodTmp))
                ShowTables("临时数据库表")
            Case TvNodeKey.NodeKey(CInt(CESEnum_TreeNode.NodView))
                ShowTables("视图")
            Case Else
                ' Any other name, such as a menu category node, is treated as a category.
                ShowTables("分类")
        End Select

    End Sub

    ''' <summary>
    ''' 获得节点下的所有子节点对应的RtId
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetRtIdsFromMenu() As String
        ' Collects the current category's id (its node name minus the first character) and the id
        ' of every menu item whose Path contains it. For example, with current id 3, items Id=3
        ' and Path ",3,7," both qualify.
        Dim i As Integer
        Dim sRtIds As String
        sRtIds = ""

        For i = 0 To m_oMenu.Count - 1
            With m_oMenu.Item(i)
                If Mid(tv.CurrentNode.Name, 2) = .Id Or _
                    (InStr(1, .Path, "," & Mid(tv.CurrentNode.Name, 2) & ",")) > 0 Then
                    sRtIds = IIf(sRtIds = "", .Id, sRtIds & "," & .Id)
                End If
            End With
        Next i


        GetRtIdsFromMenu = sRtIds
    End Function

    ' ShowAndReturn的 Shadows
    Public Shadows Function ShowAndReturn(Optional ByRef tId As String = "", _
                                          Optional ByVal notQry As Boolean = False, _
                                          Optional ByVal rewriTe As Boolean = False, _
                                          Optional ByVal map As Boolean = False, _
                                          Optional ByRef newView As Boolean = False, _
                                          Optional ByVal exceptDtIds As String = "", _
                                          Optional ByVal onlyCreated As Boolean = False _
                                          ) As System.Windows.Forms.DialogResult
        ' The fields must be set before ShowDialog because Load and InitTree read them.
        m_bNotQry = notQry
        m_bRewriTe = rewriTe
        m_bMap = map
        m_sTId = tId
        m_sExceptDtIds = exceptDtIds
        m_bOnlyCreated = onlyCreated

        Dim iDlgRet As DialogResult
        iDlgRet = MyBase.ShowDialog()
        ' The new-view flag is returned for any result, but tId is updated only on OK.
        newView = m_bNewView
        If iDlgRet.Equals(System.Windows.Forms.DialogResult.OK) Then
            tId = m_sTId
        End If

        ShowAndReturn = iDlgRet
    End Function

    ' 进入行事件
    Private Sub grdSelTable_RowEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdSelTable.RowEnter
        Dim oGrid As MyGrid = CType(sender, MyGrid)

        ' Rows with an empty flag cell leave the button unchanged.
        If oGrid.Text(e.RowIndex, 3) = "" Then Exit Sub

        Me.cmdReadView.Visible = oGrid.Text(e.RowIndex, 3)

    End Sub

    ''' <summary>
    ''' 添加视图分类
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddView_Class()
        Dim i As Integer
        Dim oViewClass As ESViewClass
        Try
            ' The query result replaces the new instance just created. Classes are added in the
            ' order returned, each under the parent looked up by key.
            oViewClass = New ESViewClass
            oViewClass = SimpleQry.GetAllViewClass()

            For i = 0 To oViewClass.Count - 1
                With oViewClass.Item(i)
                    ViewClass_AddToTree(.Id, .Name, .SuperId)
                End With
            Next i
        Catch oE As Exception
            ' On error the view branch keeps any classes already added.
            ErrorControl.EchoError(oE, -1, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' 加入到Tree中
    ''' </summary>
    ''' <param name="classId"></param>
    ''' <param name="name"></param>
    ''' <param name="superId"></param>
    ''' <remarks></remarks>
    Private Sub ViewClass_AddToTree(ByVal classId As Integer, _
                                        ByVal name As String, _
                                        ByVal superId As Integer)
        Dim key As String
        Dim sParentKey As String

        ' 6 is NodView, so class nodes sit under the view branch. A superId of 0 means the class
        ' hangs directly on the view root.
        key = TvNodeKey.NodeKey(6, classId)

        If superId = 0 Then
            sParentKey = TvNodeKey.NodeKey(6)
        Else
            sParentKey = TvNodeKey.NodeKey(6, superId)
        End If

        tv.AddNode(key, name, sParentKey, DesignKey.NodeIcon(17), "", False, False, False, Nothing)
    End Sub

End Class
