' Shows a document-management folder tree next to a paged document grid, and runs document actions
' on the selected rows: open, check in, check out, cancel check-out, delete, rename, move, logs,
' relations and image preview. Init builds the tree. Selecting a node parses its name into
' m_state, and RefreshData then loads a page of documents into rows built by AddDocRow. InitCol
' builds the grid columns from the user's column settings. GetColIndex maps a column enum to its
' 1-based grid position, and nearly every action reads document ids through it. m_hFolders maps
' folder path ids to tree node keys, so AddNode can attach each folder under its parent. Option
' Compare Text makes the string = and <> tests here case-insensitive.
Option Compare Text
Imports ESDm
Imports ESBase
Imports ESMbCore
Imports System.Windows.Forms
Imports ESCore.Rpt
Imports System.IO
Imports System.Collections.Generic

''' <summary>
''' Derives from VeltaVia.Uo_BaseControl; the Init override below calls the base Init before doing
''' its own setup.
''' </summary>
Public Class uo_DmsData
    Inherits VeltaVia.Uo_BaseControl

    Public Sub New()
        InitializeComponent()

    End Sub

#Region "定义成员变量"
    ''' <summary>
    ''' Raised after each successful refresh, when the grid's row changes, when preview is switched
    ''' on, and when the hosting tab is selected again; this control handles it itself to drive the
    ''' image preview.
    ''' </summary>
    Public Event RowIndexSelectChanged(ByVal rowIndex As Integer)
    ''' <summary>
    ''' Raised by tvwDms_AfterSelect after the documents for the new node have been loaded.
    ''' </summary>
    Public Event TreeNodeSelectChanged(ByVal node As TreeNode)
    ''' <summary>
    ''' Raised only from the ShowToolBar setter and handled by uo_DmsData_NeedToolBar, which lays
    ''' out the grid around the toolstrip.
    ''' </summary>
    Private Event NeedToolBar(ByVal IsShow As Boolean) ' 父窗体双击事件

    ''' <summary>
    ''' Describes the current selection: node key and type, item key, document-manager id and type,
    ''' folder id and type, the empty flag and the data filter. tvwDms_AfterSelect resets it with
    ''' Init on each selection.
    ''' </summary>
    Friend m_state As New DMNodeInfo
    ''' <summary>
    ''' Used as the document source when the selected node type is Search; RefreshData calls FindAll
    ''' on it, so it must be assigned before such a refresh.
    ''' </summary>
    Public FindDocs As ESDm.DmDocs
    ''' <summary>
    ''' When true, RefreshData turns multi-select back on after loading a non-empty page.
    ''' </summary>
    Public m_bShowMultiSel As Boolean = True
    ''' <summary>
    ''' Passed to the controller's OpenDoc in DocOpen and exposed through Caller.
    ''' </summary>
    Private m_oCaller As ICAXCallerForExcel

    ''' <summary>
    ''' Keyed by folder path id, such as "R.5." for a top-level folder or "R.5.12." for its child,
    ''' plus "0" for the root Docs node. Each entry holds the tree node key that children need as
    ''' their parent key. InitTreeView creates a fresh dictionary on each rebuild.
    ''' </summary>
    Private m_hFolders As Generic.Dictionary(Of String, DMFolderInfo)
    ''' <summary>
    ''' Per-folder record: folder id, tree node name, path id, and the access type computed by
    ''' GetFolderType from read/write rights.
    ''' </summary>
    Private Structure DMFolderInfo
        Public Id As String
        Public Key As String
        Public Path As String
        '添加目录类型变量
        Public FolderType As DMTvType
    End Structure
    ''' <summary>
    ''' When false, folder nodes get an "empty" placeholder child, which tvwDms_BeforeExpand
    ''' replaces on demand. The flag is also passed to the folder query in InitTreeView and to the
    ''' folder document query in RefreshData.
    ''' </summary>
    Private m_bShowSubDirFile As Boolean = True ' 是否显示子文件夹下文件
    ''' <summary>
    ''' The setter only stores the value; SetOptionShowSubDirFile also refreshes the grid.
    ''' </summary>
    Public Property ShowSubDirFile() As Boolean
        Get
            Return m_bShowSubDirFile
        End Get
        Set(ByVal value As Boolean)
            m_bShowSubDirFile = value
        End Set
    End Property
    ''' <summary>
    ''' 数据列设置
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oDmColSettings As ESDm.DmColSettings = Nothing '数据列设置
    ''' <summary>
    ''' Maps each column enum to its 1-based grid position; it stays Nothing until InitCol has run
    ''' once, and GetColIndex falls back to the enum value in that case.
    ''' </summary>
    Private m_hNewColIndex As Generic.Dictionary(Of CESEnum_DOCCOLS_DM, Integer) = Nothing
    ''' <summary>
    ''' Upper bound of the row array in AddDocRow. InitCol sets it to 15, so each row array has 16
    ''' slots: six fixed values, then one per column setting.
    ''' </summary>
    Private m_iGridColNum As Integer
    ''' <summary>
    ''' Bound to the grid and placed at the right end of the operations toolstrip in Init.
    ''' </summary>
    Private m_uoSearch As New Ocx11.SearchBoxControl '搜索控件
    ''' <summary>
    ''' Created on the first previewable row and created again if the user has closed (disposed) it.
    ''' </summary>
    Private m_frmImagePreview As frmPub_ImagePreview = Nothing
    ''' <summary>
    ''' The TabPage that hosts this control, found by BindEvent; compared with the tab control's
    ''' selection to tell whether this page is showing.
    ''' </summary>
    Private currentTabPage As System.Windows.Forms.TabPage

    ''' <summary>
    ''' 初始化窗体
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Init()
        ' Base setup runs first, then resource strings are applied to this control's children
        ' before the tree is filled.
        MyBase.Init()
        Call ResourceControl.LoadResStrings(Me, False)

        InitTreeView()

        ' Multi-select is turned on here; InitCol turns it off while it rebuilds columns and back
        ' on afterwards.
        UoData.ShowMultiSelect = True
        '搜索控件
        m_uoSearch.Grid = UoData.dataGrid
        ' Wrapping the search box in a ToolStripControlHost lets it sit on the toolstrip as an
        ' item, aligned right, with a 2-pixel top margin.
        Dim hostSearch As New ToolStripControlHost(m_uoSearch, "uoSearch")
        hostSearch.Alignment = ToolStripItemAlignment.Right
        hostSearch.Margin = New Padding(0, 2, 0, 0)
        hostSearch.BackColor = Color.Transparent
        tsrOperations.Items.Add(hostSearch)

        ' BindEvent walks up the Parent chain, so Init has to run after the control is placed in
        ' its TabPage or Form.
        BindEvent()
    End Sub

    ''' <summary>
    ''' 获取OCX控制对象
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property Caller() As ICAXCallerForExcel
        Get
            Return m_oCaller
        End Get
    End Property

    Private m_bToolBar As Boolean = False

    Public Property ShowToolBar() As Boolean
        Get
            Return m_bToolBar
        End Get
        Set(ByVal value As Boolean)
            m_bToolBar = value
            ' The private NeedToolBar event is handled by this same control, so setting the
            ' property immediately moves and resizes the grid.
            RaiseEvent NeedToolBar(m_bToolBar)
        End Set
    End Property
#End Region

#Region "文档树"
    ''' <summary>
    ''' 只显示子文件夹下文件选项改变动作
    ''' </summary>
    ''' <param name="val"></param>
    ''' <remarks></remarks>
    Friend Sub SetOptionShowSubDirFile(ByVal val As Boolean)
        ' Stores the option and reloads the grid only for folder nodes; the Docs root and Search
        ' nodes do not depend on it. The reload keeps the current page and sort order.
        m_bShowSubDirFile = val
        If m_state.NodType <> DMTvType.Docs AndAlso m_state.NodType <> DMTvType.Search Then
            RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' The first registration of a path wins: later calls with the same path return early. This
    ''' lets the recursive AddNode calls register ancestors without a duplicate-key failure, but it
    ''' also means a later folder with the same path keeps the earlier key and type.
    ''' </summary>
    Private Sub AddFolderInfo(ByVal Id As String, ByVal key As String, ByVal path As String, ByVal folderType As DMTvType)
        If m_hFolders.ContainsKey(path) Then Return

        Dim _folderInfo As New DMFolderInfo
        With _folderInfo
            .Id = Id
            .Key = key
            .Path = path
            .FolderType = folderType    '添加目录类型变量
        End With
        m_hFolders.Add(path, _folderInfo)
    End Sub

    ''' <summary>
    ''' 初始化树型控件
    ''' </summary>
    ''' <param name="selectedKey">定位选中节点</param>
    ''' <remarks></remarks>
    Friend Sub InitTreeView(Optional ByVal selectedKey As String = "")
        ' The tree and the folder map are cleared together because AddNode looks up parents in the
        ' map and expects each one to have a node in the tree.
        tvwDms.Clear()
        m_hFolders = Nothing
        m_hFolders = New Generic.Dictionary(Of String, DMFolderInfo)

        ' The root Docs node is registered under path "0" with its own node key.
        AddFolderInfo("0", TvNodeKey.NodeKey(DMTvType.Docs), "0", DMTvType.Docs)
        AddNode(DMTvType.Docs, "", ResourceControl.LoadResString(gcNodeDocText))

        ' Loads every folder the user may see. On failure the error is shown and the method exits,
        ' leaving only the root node and making no selection.
        Dim fs As New DmFolders(g_newConnState)
        If Not fs.GetAllWithAuth(g_newConnState.loginInfo.userId, False, Not m_bShowSubDirFile) Then
            ErrorControl.EchoError(fs.ErrNumber, fs.ErrDescription)
            Exit Sub
        End If
        ' Each folder is added with the shared selectedKey variable. AddNode creates any missing
        ' ancestors itself, so the list does not have to be ordered parents-first.
        For Each f As DmFolder In fs.List
            AddNode(f, selectedKey)
        Next

        ' AddNode takes selectedKey ByRef and replaces it with the node name when a folder's id
        ' matches. After the loop it therefore holds a tree node name, or the raw id if nothing
        ' matched. If GetNode finds no node for it, the root is selected instead.
        If selectedKey = "" Then
            tvwDms.SelectedNode = tvwDms.Nodes(0)
        Else
            tvwDms.SelectedNode = tvwDms.GetNode(selectedKey)
            If tvwDms.SelectedNode Is Nothing Then
                tvwDms.SelectedNode = tvwDms.Nodes(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts read/write rights to a folder node type: both give FolderRW, read alone FolderR,
    ''' write alone FolderW, and neither gives None.
    ''' </summary>
    Private Shared Function GetFolderType(ByVal r As Boolean, ByVal w As Boolean) As DMTvType
        If r And w Then
            Return DMTvType.FolderRW
        ElseIf r Then
            Return DMTvType.FolderR
        ElseIf w Then
            Return DMTvType.FolderW
        Else
            Return DMTvType.None
        End If
    End Function
    ''' <summary>
    ''' Chooses the type for the repository half of a node key: Doc when the manage flag is set,
    ''' otherwise DocWithNoManage.
    ''' </summary>
    Private Shared Function GetDMType(ByVal m As Boolean) As DMTvType
        If m Then
            Return DMTvType.Doc
        Else
            Return DMTvType.DocWithNoManage
        End If
    End Function
    ''' <summary>
    ''' 添加无权限的目录
    ''' </summary>
    ''' <param name="folderId"></param>
    ''' <remarks></remarks>
    Friend Sub AddNewFolder(ByVal folderId As Integer)
        ' Loads the folder by id with the All filter, then adds it through AddNode. The id string
        ' is passed as selectedKey so AddNode replaces it with the new node's name, which is then
        ' selected. Load errors are thrown and shown by the Catch block.
        Try
            Dim folder As New DmFolder(g_newConnState)
            Dim tvFolder As TreeNode
            Dim newNodeKey As String = CStr(folderId)
            If folder.GetOne(folderId, CESENUM_DMFOLDER_FILTER.All) = False Then
                Throw New Exception(folder.ErrDescription)
            End If
            AddNode(folder, newNodeKey)
            ' If no added folder matched the id, newNodeKey still holds the bare id; GetNode then
            ' returns Nothing and the current selection is kept.
            tvFolder = tvwDms.GetNode(newNodeKey)
            If tvFolder IsNot Nothing Then tvwDms.SelectedNode = tvFolder
        Catch ex As Exception
            ErrorControl.EchoError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the node name from type and key, and the icon from the type alone. InitTreeView uses
    ''' this overload for the root Docs node, passing an empty parent key.
    ''' </summary>
    Friend Sub AddNode(ByVal tp As DMTvType, ByVal key As String, ByVal text As String, Optional ByVal fKey As String = "", Optional ByVal toolTipText As String = "")
        Dim nodeKey As String = TvNodeKey.NodeKey(tp, key)
        Dim nodeIcon As String = DMKey.NodeIcon(tp)

        Dim node As TreeNode = tvwDms.AddNode(nodeKey, text, fKey, nodeIcon, "", False, False, False, Nothing)
        If toolTipText.Length > 0 Then node.ToolTipText = toolTipText

    End Sub

    ''' <summary>
    ''' Node names are composite: "repositoryKey|folderKey" for repository root nodes (isDoc) and
    ''' "folderKey|repositoryKey" for folders. tvwDms_AfterSelect splits them on "|". path_id lists
    ''' folder ids after "R.", each followed by a dot, and the path's owner is placed under the node
    ''' registered for parent_id.
    ''' </summary>
    Friend Sub AddNode(ByVal tp As DMTvType, ByVal key As Integer, ByVal text As String, ByVal isDoc As Boolean, ByVal tpFolder As DMTvType, ByVal folderId As Integer, ByVal folderName As String, Optional ByRef selectedKey As String = "", _
      Optional ByVal path_id As String = "", Optional ByVal parent_id As String = "", Optional ByVal toolTipText As String = "", Optional ByVal isLeafNode As Boolean = False)
        ' With no path id, the node is treated as top-level: folderId 7 gives "R.7.".
        If path_id = "" Then
            path_id = "R." & CStr(folderId) & "."
        End If

        Dim nodeKey As String = TvNodeKey.NodeKey(tp, key)

        Dim fnodeKey As String = TvNodeKey.NodeKey(tpFolder, folderId)

        Dim iconTp As String = ""
        Dim nodekey0 As String = ""
        Dim NodeText As String = ""

        If isDoc Then
            nodekey0 = nodeKey & "|" & fnodeKey
            iconTp = DMKey.NodeIcon(tp)
            NodeText = text
        Else
            nodekey0 = fnodeKey & "|" & nodeKey
            iconTp = DMKey.NodeIcon(tpFolder)
            NodeText = folderName
        End If

        ' Segment 1 of the path id is the top-level folder id: "R.5.12." splits into "R", "5",
        ' "12", "", so iFolderId is 5. CInt throws if that segment is missing or not a number.
        Dim iFolderId As Integer = CInt(path_id.Split(CChar("."))(1))
        Dim _folderInfo As New DMFolderInfo
        Dim FindOK As Boolean = m_hFolders.ContainsKey("R." & CStr(iFolderId) & ".")
        If FindOK Then
            _folderInfo = m_hFolders("R." & CStr(iFolderId) & ".")
        End If

        Dim ParentNodeKey As String = ""
        ' When the top-level entry is missing, a repository root is placed under the "R." entry. A
        ' folder first creates its top-level node by a recursive call as a DocWithNoManage root,
        ' named after the first segment of the path name. That call itself reads the "R." entry,
        ' so the entry has to be present.
        If Not FindOK Then
            If isDoc Then
                ParentNodeKey = m_hFolders("R.").Key
            Else
                AddNode(DMTvType.DocWithNoManage, iFolderId, toolTipText.Split(CChar("\"))(0), True, DMTvType.None, iFolderId, toolTipText.Split(CChar("\"))(0), selectedKey)
                _folderInfo = m_hFolders("R." & CStr(iFolderId) & ".")
                ParentNodeKey = _folderInfo.Key
            End If
        Else
            ' When the top-level entry already exists, a repository-root node for it is not added
            ' again.
            If isDoc Then Return ' 如果父文件夹不存在则添加，添加时可获取父级目录信息，不用添加文档后再添加文档信息
        End If

        ' Creates any missing intermediate folders, shallowest first. For "R.5.12.30." the
        ' segments are R, 5, 12, 30, "" (UBound 4), so the loop runs only for i = 2. It checks
        ' "R.5.12.", named from path-name segment 1, and creates it under "R.5." if missing. The
        ' node's own id and the trailing empty segment are skipped.
        If Not isDoc Then
            Dim tmpArr As String() = path_id.Split(CChar("."))
            Dim tmpArr2 As String() = toolTipText.Split(CChar("\"))
            Dim tFolder As String = "R." & tmpArr(1) & "."
            Dim tName As String = tmpArr2(0)
            Dim tmpFolder As String = ""
            For i As Integer = 2 To UBound(tmpArr) - 2
                tmpFolder = tFolder
                tFolder += tmpArr(i) & "."
                tName += "\" & tmpArr2(i - 1)
                FindOK = m_hFolders.ContainsKey(tFolder)
                If FindOK Then
                    _folderInfo = m_hFolders(tFolder)
                End If

                If Not FindOK Then
                    ' Each missing ancestor is added as an ordinary folder with type None, its own
                    ' path, and the previous level as parent. Because shallower levels were
                    ' handled in earlier iterations, its parent lookup succeeds.
                    AddNode(DMTvType.None, CInt(tmpArr(i)), tmpArr2(i - 1), False, DMTvType.None, CInt(tmpArr(i)), tmpArr2(i - 1), selectedKey, tFolder, tmpFolder, tName)
                End If
            Next

            ' The direct parent is found by parent_id; when it is unknown, the node falls back to
            ' the "R." entry's key.
            FindOK = m_hFolders.ContainsKey(parent_id)
            If FindOK Then
                _folderInfo = m_hFolders(parent_id)
            End If
            If Not FindOK Then
                ParentNodeKey = m_hFolders("R.").Key
            Else
                ParentNodeKey = _folderInfo.Key
            End If
        End If


        Dim node As TreeNode = tvwDms.AddNode(nodekey0, NodeText, ParentNodeKey, iconTp, "", False, False, False, Nothing)
        ' For lazily loaded trees, a child named "empty" goes under each folder node. It carries
        ' the path id in its tooltip, which tvwDms_BeforeExpand uses to fetch that folder's
        ' subfolders.
        If isLeafNode AndAlso Not m_bShowSubDirFile Then
            Dim tmpNode As TreeNode = tvwDms.AddNode(nodekey0 & "|" & "empty", "empty", nodekey0, iconTp, "", False, False, False, Nothing)
            tmpNode.ToolTipText = path_id
        End If
        If toolTipText.Length > 0 Then node.ToolTipText = toolTipText

        '添加目录类型传值
        AddFolderInfo(CStr(folderId), nodekey0, path_id, tpFolder)

        ' On a match, selectedKey becomes the tree node name. A node name contains "|", so it can
        ' never equal a bare id, and later folders leave it unchanged.
        If selectedKey = CStr(folderId) Then
            selectedKey = node.Name
        End If
    End Sub

    ''' <summary>
    ''' Returns the access type recorded for a path id, or None when the path has not been added to
    ''' the tree.
    ''' </summary>
    Friend Function GetFolderType(ByVal path_id As String) As DMTvType
        Dim _folderInfo As New DMFolderInfo
        Dim FindOK As Boolean = m_hFolders.ContainsKey(path_id)
        If FindOK Then
            _folderInfo = m_hFolders(path_id)
        End If
        If Not FindOK Then
            Return DMTvType.None
        Else
            Return _folderInfo.FolderType
        End If
    End Function

    ''' <summary>
    ''' Converts a DmFolder into the main overload's arguments: the repository id becomes the node
    ''' key, isRoot chooses between a root node and a folder node, and isLeafNode is True so
    ''' placeholders can be added.
    ''' </summary>
    Private Sub AddNode(ByVal folder As DmFolder, ByRef selectedKey As String)
        Dim tf As DMTvType = GetDMType(folder.useAuth.m)
        Dim tft As DMTvType = GetFolderType(folder.useAuth.r, folder.useAuth.w)
        AddNode(tf, folder.repositoryId, folder.repositoryName, folder.isRoot, tft, folder.folderId, folder.folderName, selectedKey, folder.pathId, folder.parentPathId, folder.pathName, True)
    End Sub


    Private Sub tvwDms_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwDms.AfterSelect
        ' The user's paging options are applied before any load, so the page size is fixed before
        ' RefreshData runs.
        UoData.SetPageInfo(g_oUserOpt.MultiPage, g_oUserOpt.PageSize)

        ' For the node whose name equals the Docs text, the state is reset and no data is loaded.
        If tvwDms.CurrentNode().Name = ResourceControl.LoadResString(gcNodeDocText) Then
            m_state.Init()
            Exit Sub
        End If

        ' The previous wait state is remembered so that only this call restores the cursor it
        ' changed.
        Dim bWaitCursor As Boolean = Me.UseWaitCursor
        If Not bWaitCursor Then WaitCursor()
        ' The state is reset so that ids from the previously selected node cannot carry over to
        ' the new one.
        m_state.Init()

        Dim newNodType As Integer = 0
        Dim newItemKey As String = ""
        ' The whole node name is parsed first; for a composite name, the halves are parsed again
        ' below.
        TvNodeKey.SplitNodeKey(e.Node.Name, newNodType, newItemKey)
        With m_state
            .NodKey = e.Node.Name
            .NodType = newNodType
            .ItemKey = newItemKey
        End With


        ' Each half of a composite name is classified by its type. Types 1 to 3 set the
        ' document-manager id and type; any other type sets the folder id and type. For a folder
        ' node "folderKey|repoKey", half 0 fills FOLDERID and half 1 fills DMID.
        If e.Node.Name.IndexOf("|") > 0 Then
            Dim keys() As String = e.Node.Name.Split(CChar("|"))
            For i As Integer = 0 To 1
                TvNodeKey.SplitNodeKey(keys(i), newNodType, newItemKey)
                With m_state
                    If newNodType > 0 And newNodType <= 3 Then
                        .DMID = CInt(newItemKey)
                        .DMType = newNodType
                    Else
                        .FOLDERID = CInt(newItemKey)
                        .FolderType = newNodType
                    End If
                End With
            Next
        End If

        ' The Integer argument chooses the pageIndex overload, so this loads page 1 with the
        ' current page size and sort. Columns are rebuilt only if the grid has none.
        RefreshData(1)
        ' Handlers run before the cursor is restored.
        RaiseEvent TreeNodeSelectChanged(e.Node)
        If Not bWaitCursor Then ApplyCursor()
    End Sub
#End Region

#Region "文档列表刷新"
    ''' <summary>
    ''' 刷新文档列表数据
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RefreshData(Optional ByVal needFlushCol As Boolean = False)
        ' Reloads with the grid's current page, page size and sort, for example after a document
        ' action.
        RefreshData(UoData.CurrentPageIndex, UoData.PageSize, UoData.SortName, UoData.SortMode, needFlushCol)
    End Sub

    ''' <summary>
    ''' 刷新文档列表数据
    ''' </summary>
    ''' <param name="pageIndex">页号</param>
    ''' <remarks></remarks>
    Private Sub RefreshData(ByVal pageIndex As Integer, Optional ByVal needFlushCol As Boolean = False)
        RefreshData(pageIndex, UoData.PageSize, UoData.SortName, UoData.SortMode, needFlushCol)
    End Sub

    ''' <summary>
    ''' Check state and multi-select are cleared before the columns are removed, so no checked-row
    ''' state refers to columns that are gone.
    ''' </summary>
    Private Sub ClearCol()
        UoData.ShowMultiSelect = False
        UoData.MultiChecked = False

        UoData.ClearCols()
    End Sub
    ''' <summary>
    ''' 初始化列数据 事实上在列设置中有选择不同选项或者切换登录用户时才会更新，否则可以考虑只初始化一次
    ''' </summary>
    ''' <remarks></remarks>

    Private Sub InitCol()
        ' InitCol rebuilds all columns from the user's column settings. If loading the settings
        ' fails, the method exits with the grid left without columns and the index map unchanged.
        ClearCol()
        '获取列设置
        Dim oDmColSetting As ESDm.DmColSetting
        Dim iShowCol As Integer = 0
        m_oDmColSettings = New ESDm.DmColSettings(g_newConnState)
        If Not m_oDmColSettings.GetAll(g_newConnState.loginInfo.userId) Then
            ErrorControl.EchoError(m_oDmColSettings.ErrNumber, m_oDmColSettings.ErrDescription)
            Exit Sub
        End If
        With UoData.dataGrid
            '添加默认列
            .AddCol("", 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.CheckBox, Ocx11.MyGrid.CESEnum_GridColDataType.String, DataGridViewContentAlignment.MiddleCenter, , , , True)
            .AddCol(ResourceControl.LoadResString(gcDMDocIDText), 0, , , DataGridViewContentAlignment.MiddleCenter, , , , True)
            .AddCol(ResourceControl.LoadResString(gcDMCheckOutIdText), 0, , , DataGridViewContentAlignment.MiddleCenter, , , , True)
            .AddCol(ResourceControl.LoadResString(gcDMFolderIdText), 0, , , DataGridViewContentAlignment.MiddleCenter, , , , True)
            .AddCol(ResourceControl.LoadResString(gcDMRepoIdText), 0, , , DataGridViewContentAlignment.MiddleCenter, , , , True)
            .AddCol(ResourceControl.LoadResString(gcDMPathIdText), 0, , , DataGridViewContentAlignment.MiddleCenter, , , , True)

            ' One column per setting: width 100 when shown, 0 when hidden, keyed by ColKey;
            ' columns with the "extattr" key cannot be sorted.
            For Each oDmColSetting In m_oDmColSettings.List
                If oDmColSetting.ShowCol = ESDm.CESEnum_DmColSetting_ShowCol.ColShow Then
                    iShowCol = 100
                Else
                    iShowCol = 0
                End If
                '如果字段为扩展属性的话指定排序选项不可点击
                .AddCol(oDmColSetting.ColName, iShowCol, , , DataGridViewContentAlignment.MiddleCenter, , CType(IIf(oDmColSetting.ColKey = "extattr", DataGridViewColumnSortMode.NotSortable, DataGridViewColumnSortMode.Automatic), Integer), , True, False, oDmColSetting.ColKey)
            Next

        End With

        ' The position map is built only after the columns exist. m_iGridColNum sets the size of
        ' the row array used by AddDocRow.
        InitNewColIndex()
        UoData.ShowMultiSelect = True
        m_iGridColNum = 15
    End Sub
    ''' <summary>
    ''' 初始化新的列顺序
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitNewColIndex()
        ' Positions are 1-based in column order: CheckStat 1, DOCID 2, CHECKOUTBY 3, FOLDERID 4,
        ' REPID 5, PATHID 6, then settings from 7 in list order. If DOCNAME is the first setting,
        ' it maps to 7. Each DefaultIndex must be unique, because Dictionary.Add throws on a
        ' repeated key.
        Dim iIndex As Integer
        Dim oDmColSetting As ESDm.DmColSetting
        m_hNewColIndex = New Generic.Dictionary(Of CESEnum_DOCCOLS_DM, Integer)
        iIndex = 1
        m_hNewColIndex.Add(CESEnum_DOCCOLS_DM.CheckStat, iIndex)
        iIndex += 1
        m_hNewColIndex.Add(CESEnum_DOCCOLS_DM.DOCID, iIndex)
        iIndex += 1
        m_hNewColIndex.Add(CESEnum_DOCCOLS_DM.CHECKOUTBY, iIndex)
        iIndex += 1
        m_hNewColIndex.Add(CESEnum_DOCCOLS_DM.FOLDERID, iIndex)
        iIndex += 1
        m_hNewColIndex.Add(CESEnum_DOCCOLS_DM.REPID, iIndex)
        iIndex += 1
        m_hNewColIndex.Add(CESEnum_DOCCOLS_DM.PATHID, iIndex)
        iIndex += 1

        For Each oDmColSetting In m_oDmColSettings.List
            m_hNewColIndex.Add(oDmColSetting.DefaultIndex, iIndex)
            iIndex += 1
        Next
    End Sub
    ''' <summary>
    ''' 获取自定义列的新顺序
    ''' </summary>
    ''' <param name="defaultIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetColIndex(ByVal defaultIndex As CESEnum_DOCCOLS_DM) As Integer
        ' Before InitCol has run, the enum's own value is used as the position. After that, asking
        ' for a column that no setting defines throws KeyNotFoundException.
        If m_hNewColIndex Is Nothing Then
            Return defaultIndex
        End If
        Return m_hNewColIndex(defaultIndex)
    End Function

    ''' <summary>
    ''' Every node except the Docs root loads documents: from the selected folder, or from FindDocs
    ''' for a Search node. The page is written row by row, then sorted and paged. The Docs root only
    ''' clears the columns and shows a count of 0.
    ''' </summary>
    Private Sub RefreshData(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByVal sortName As String, ByVal sortMode As SortOrder, Optional ByVal needFlushCol As Boolean = False)
        Dim iTotalCount As Integer = 0

        Dim dmDocs As ESDm.DmDocs
        Dim iRow As Integer
        Dim oDoc As DmDoc

        If Not m_state.NodType = DMTvType.Docs Then

            ' Columns are rebuilt only on request or when there are none, so paging and sorting
            ' keep the current column layout.
            If needFlushCol OrElse UoData.dataGrid.ColumnCount = 0 Then
                InitCol()
            End If

            If Not m_state.NodType = DMTvType.Search Then
                dmDocs = New ESDm.DmDocs(g_newConnState)
                ' iTotalCount is filled by the query for the page display. m_bShowSubDirFile
                ' decides whether documents in subfolders are included.
                If Not dmDocs.GetAllInFolderIncludeSubDir(m_state.FOLDERID, g_newConnState.loginInfo.userId, _
                m_state.DataFilter, _
                pageSize, pageIndex, sortName, sortMode, iTotalCount, True, m_bShowSubDirFile) Then
                    ErrorControl.EchoError(dmDocs.ErrNumber, dmDocs.ErrDescription)
                    Exit Sub
                End If
            Else
                ' A search re-runs the stored query for the requested page and sort.
                If Not FindDocs.FindAll(pageSize, pageIndex, sortName, sortMode, iTotalCount, True) Then
                    ErrorControl.EchoError(FindDocs.ErrNumber, FindDocs.ErrDescription)
                    Exit Sub
                End If
                dmDocs = FindDocs
                iTotalCount = iTotalCount
            End If

            ' The row count is set first, and AddDocRow then writes each row by its index.
            UoData.dataGrid.RowCount = dmDocs.Count
            ' BEmpty drives which buttons and menu items GridMenuState shows.
            m_state.BEmpty = (dmDocs.Count <= 0)
            iRow = 0
            For Each oDoc In dmDocs.List
                AddDocRow(iRow, oDoc)
                iRow += 1
            Next

            UoData.dataGrid.AutoResizeColumns()

            ' Sorting applies only to the rows on the displayed page.
            If Not String.IsNullOrEmpty(sortName) Then
                UoData.dataGrid.SortColumn(sortName, sortMode)
            End If

            UoData.ShowPageInfo("", pageSize, iTotalCount, pageIndex)
            ' Multi-select comes back only when the page has rows and m_bShowMultiSel allows it.
            If Not m_state.BEmpty And m_bShowMultiSel Then
                UoData.ShowMultiSelect = True
            End If

        Else
            ClearCol()
            UoData.ShowPageInfo("", pageSize, 0, pageIndex)
        End If

        ' A failed query exits before this point, so no row event is raised for it.
        RaiseEvent RowIndexSelectChanged(UoData.dataGrid.CurrentRowIndex)
    End Sub

    ''' <summary>
    ''' 添加文档列表行
    ''' </summary>
    ''' <param name="rowIndex">行号</param>
    ''' <param name="oDmDoc">数据对象</param>
    ''' <remarks></remarks>
    Private Sub AddDocRow(ByVal rowIndex As Integer, ByVal oDmDoc As DmDoc)
        ' Fills the row array in column order: the six fixed values first, then one value per
        ' column setting, then the whole row is written to the grid at once.
        Dim i As Integer
        Dim iRow(m_iGridColNum) As Object
        Dim sOperate As String

        sOperate = GetDocState(oDmDoc)

        i = 0
        ' No icon when the document state is 0 or nobody has it checked out. "DocLocal" when the
        ' current user checked it out and the check-out key matches the local one. "DocOutBound"
        ' in every other case.
        iRow(i) = IIf(oDmDoc.state = 0 Or oDmDoc.checkoutById = 0, Nothing, _
        IIf(oDmDoc.checkoutById = g_newConnState.loginInfo.userId And oDmDoc.CheckOut_kk = oDmDoc.LocalCheckOut_kk, _
        imlIcon.Images("DocLocal"), imlIcon.Images("DocOutBound")))

        i += 1
        iRow(i) = oDmDoc.docId
        i += 1
        iRow(i) = oDmDoc.checkoutById
        i += 1
        iRow(i) = oDmDoc.folderId
        i += 1
        iRow(i) = oDmDoc.repositoryId
        i += 1
        iRow(i) = oDmDoc.pathId
        i += 1
        Dim oDmColSetting As ESDm.DmColSetting
        For Each oDmColSetting In m_oDmColSettings.List
            ' Cases are compared as the decimal text of the enum value. Column kinds not listed
            ' here, such as extended attributes, get an empty string.
            Select Case UCase(CStr(CInt(oDmColSetting.DefaultIndex)))
                Case CStr(CInt(CESEnum_DOCCOLS_DM.DOCNAME))
                    iRow(i) = oDmDoc.docName
                Case CStr(CInt(CESEnum_DOCCOLS_DM.PATHNAME))
                    iRow(i) = oDmDoc.pathName
                Case CStr(CInt(CESEnum_DOCCOLS_DM.FILENAME))
                    iRow(i) = oDmDoc.filenameUser
                Case CStr(CInt(CESEnum_DOCCOLS_DM.DOCTYPE))
                    iRow(i) = cstCaxDocType2(oDmDoc.caxDocType)
                Case CStr(CInt(CESEnum_DOCCOLS_DM.STATE))
                    iRow(i) = sOperate
                Case CStr(CInt(CESEnum_DOCCOLS_DM.DocVersion))
                    iRow(i) = oDmDoc.version
                Case CStr(CInt(CESEnum_DOCCOLS_DM.LASTOPERATE))
                    iRow(i) = oDmDoc.lastOperateTime
                Case CStr(CInt(CESEnum_DOCCOLS_DM.LOCALPATHNAME))
                    ' The local path is shown only when the state text equals the resource string
                    ' for a local check-out.
                    iRow(i) = IIf(sOperate = ResourceControl.LoadResString(gcDocStatesText_Local), oDmDoc.localPath, "")
                    '显示检出人
                Case CStr(CInt(CESEnum_DOCCOLS_DM.DOCCHECKOUTNAME))
                    iRow(i) = oDmDoc.checkoutByName
                Case Else
                    iRow(i) = ""
            End Select
            i += 1
        Next

        UoData.dataGrid.SetRow(rowIndex, iRow)
    End Sub

    ''' <summary>
    ''' Double-clicking the grid opens the current row's document.
    ''' </summary>
    Private Sub UoData_GrdDoubleClick() Handles UoData.GrdDoubleClick
        DocOpen()
    End Sub

    ''' <summary>
    ''' 文档列表页码变更
    ''' </summary>
    ''' <param name="pageIndex">页码号</param>
    ''' <param name="pageSize">页行数</param>
    ''' <param name="sortName">排序字段</param>
    ''' <param name="sortMode">排序方向</param>
    ''' <remarks></remarks>
    Private Sub uoData_PageIndexChangedWithOrderBy(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByVal sortName As String, ByVal sortMode As System.Windows.Forms.SortOrder) Handles UoData.PageIndexChangedWithOrderBy
        ' The grid's own paging and sort controls reload with their values and keep the current
        ' columns.
        RefreshData(pageIndex, pageSize, sortName, sortMode)
    End Sub

    ''' <summary>
    ''' Forwarded so that outside handlers and this control's preview handler both see the grid's
    ''' row changes.
    ''' </summary>
    Private Sub uoData_RowIndexSelectChanged(ByVal rowIndex As Integer) Handles UoData.RowIndexSelectChanged
        RaiseEvent RowIndexSelectChanged(rowIndex)
    End Sub
#End Region

#Region "右键菜单根据节点变化"
    ''' <summary>
    ''' Shows each toolbar button and context-menu item according to its flag in mMenuState.
    ''' Relation, record and operations items depend only on whether the grid has rows. Each
    ''' separator is visible when any item in its group is visible.
    ''' </summary>
    Friend Sub GridMenuState(ByVal mMenuState As DMMenuState)
        trpddbutOperations.Visible = Not m_state.BEmpty
        tspMenuItemOpen.Visible = mMenuState.OpenDoc
        tspButDocOpen.Visible = mMenuState.OpenDoc

        tspMenuItemCheckOut.Visible = mMenuState.CheckOut
        tspButDocCheckOut.Visible = mMenuState.CheckOut
        tspMenuItemCnlCheckOut.Visible = mMenuState.CheckOutCancel
        tspButDocCnlCheckOut.Visible = mMenuState.CheckOutCancel
        tspMenuItemCheckIn.Visible = mMenuState.CheckIn
        tspButDocCheckIn.Visible = mMenuState.CheckIn

        tspMenuItemRename.Visible = mMenuState.RenameDoc
        tspButDocRename.Visible = mMenuState.RenameDoc
        tspMenuItemMoveDoc.Visible = mMenuState.MoveDoc

        tspMenuItemDelete.Visible = mMenuState.DeleteDoc
        tspButDocDelete.Visible = mMenuState.DeleteDoc

        tspMenuItemDocRelatedDocs.Visible = Not m_state.BEmpty
        tspMenuItemDocRelatedForm.Visible = Not m_state.BEmpty
        tspddButRelated.Visible = Not m_state.BEmpty
        tspMenuItemRecords.Visible = Not m_state.BEmpty
        tspButDocRecords.Visible = Not m_state.BEmpty
        '根目录下隐藏部分工具栏按键
        tspSepOperations.Visible = Not m_state.BEmpty
        tspSepDocOpen.Visible = mMenuState.CheckIn Or mMenuState.CheckOut Or mMenuState.CheckOutCancel
        tspSepCheckIn.Visible = mMenuState.RenameDoc Or mMenuState.DeleteDoc Or mMenuState.MoveDoc
        tspSepDelete.Visible = Not m_state.BEmpty
        tspSepRelaDoc.Visible = Not m_state.BEmpty

        tspMenuSepopendoc.Visible = mMenuState.CheckIn Or mMenuState.CheckOut Or mMenuState.CheckOutCancel
        tspMenuSepCheck.Visible = mMenuState.RenameDoc Or mMenuState.DeleteDoc Or mMenuState.MoveDoc
        tspMenuSepDelete.Visible = Not m_state.BEmpty
        tspMenuSepRelaDoc.Visible = Not m_state.BEmpty
    End Sub

#End Region

#Region "文档操作"
    Private Sub tspButDocOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButDocOpen.Click
        DocOpen()
    End Sub

    Private Sub tspMenuItemOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemOpen.Click
        DocOpen()
    End Sub

    ''' <summary>
    ''' Updates the preview for row r. It does nothing when preview is off or the grid is empty. It
    ''' hides the window when the file's extension is not in the list or the controller reports no
    ''' local path. Otherwise it shows the local picture.
    ''' </summary>
    Private Sub uo_RowIndexSelectChanged(ByVal r As Integer) Handles Me.RowIndexSelectChanged
        Try
            If Not UoData.PreviewChecked OrElse UoData.dataGrid.Rows.Count = 0 Then Return

            If m_frmImagePreview Is Nothing OrElse m_frmImagePreview.IsDisposed Then
                m_frmImagePreview = New frmPub_ImagePreview
                m_frmImagePreview.InitFrom()
            End If

            Dim list As New List(Of String)("jpg|png|jpeg|gif".Split(CChar("|")))
            ' The extension is read from the FILENAME column of row r, found through GetColIndex,
            ' after lowercasing the file name.
            Dim _ext As String = Path.GetExtension(UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.FILENAME)).ToLower())
            If Not list.Contains(_ext) Then
                m_frmImagePreview.Hide()
                Return
            End If

            Dim _docId As Integer = CInt(UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCID)))
            Dim _localPath As String = String.Empty
            If Not g_oDmController.DocGetLocalPath(_docId, _localPath, CESEnum_CaxDocType.kCaxTypeUnknown) Then
                m_frmImagePreview.Hide()
                Return
            End If

            ' Focus returns to this control after the window is shown, so keyboard input stays in
            ' the grid.
            If Not m_frmImagePreview.Visible Then
                m_frmImagePreview.Show()
                Me.Focus()
            End If

            m_frmImagePreview.ShowLocalPic(_localPath)
        Catch ex As Exception
            ErrorControl.EchoError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecking hides the window. Checking re-raises the row event so the current row is
    ''' previewed at once.
    ''' </summary>
    Private Sub UoData_PreviewChanged(ByVal checked As Boolean) Handles UoData.PreviewChanged
        Try
            If Not checked Then
                If m_frmImagePreview IsNot Nothing AndAlso m_frmImagePreview.Visible Then
                    m_frmImagePreview.Hide()
                    Me.Focus()
                End If
            Else
                RaiseEvent RowIndexSelectChanged(UoData.dataGrid.CurrentRowIndex)
            End If
        Catch ex As Exception
            ErrorControl.EchoError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks up the Parent chain until it reaches a TabPage or a Form. Only when the control sits
    ''' in a TabPage inside a TabControl does it subscribe to tab changes; under a Form nothing is
    ''' wired.
    ''' </summary>
    Private Sub BindEvent()
        Dim parentCtl As Control = Me
        Do Until TypeOf parentCtl Is TabPage OrElse TypeOf parentCtl Is Form
            parentCtl = parentCtl.Parent
        Loop
        If TypeOf parentCtl Is TabPage Then
            Dim tabCtl As TabControl = TryCast(parentCtl.Parent, TabControl)
            If tabCtl Is Nothing Then Return
            currentTabPage = CType(parentCtl, TabPage)
            AddHandler tabCtl.SelectedIndexChanged, AddressOf TabControl_SelectedIndexChanged
        End If
    End Sub

    ''' <summary>
    ''' When this control's page becomes the selected tab, the row event is re-raised to bring the
    ''' preview back. When another page is selected, the preview window is hidden so it does not
    ''' stay over that page.
    ''' </summary>
    Private Sub TabControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim _this As TabControl = TryCast(sender, TabControl)
            If _this Is Nothing Then Return
            If currentTabPage.Equals(_this.SelectedTab) Then
                RaiseEvent RowIndexSelectChanged(UoData.dataGrid.CurrentRowIndex)
            Else
                If m_frmImagePreview IsNot Nothing AndAlso m_frmImagePreview.Visible Then m_frmImagePreview.Hide()
            End If
        Catch ex As Exception
            ErrorControl.EchoError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the current row's document through the controller, passing m_oCaller. A failed open is
    ''' reported only when the controller's error number is not 0. Exceptions, including a
    ''' non-numeric id, are shown by the Catch block.
    ''' </summary>
    Private Sub DocOpen()
        Try

            Dim docId As Integer = 0
            Dim docName As String = ""

            If Not GetCurrentDoc(docId, docName) Then Exit Sub
            If Not g_oDmController.OpenDoc(docId, m_oCaller) Then
                If g_oDmController.Err.ErrNumber <> 0 Then
                    ErrorControl.EchoError(g_oDmController.Err)
                End If
            End If
        Catch ex As Exception
            ErrorControl.EchoError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the current row's id and name by column position. It returns True on every path that
    ''' does not throw; CInt throws when the id cell is not numeric.
    ''' </summary>
    Private Function GetCurrentDoc(Optional ByRef docId As Integer = 0, Optional ByRef docName As String = "") As Boolean
        With UoData.dataGrid
            docId = CInt(.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID)))
            docName = .Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME))
        End With
        Return True
    End Function

    ''' <summary>
    ''' m_state.DMID is non-zero only after selecting a composite node, so the node type decides
    ''' which check-in path runs.
    ''' </summary>
    Private Sub tspButDocCheckIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButDocCheckIn.Click
        If m_state.DMID = 0 Then
            ' 检入,没有选择行（文档）
            DocCheckIn2()
        Else
            DocCheckIn(m_state.DMID)
        End If
    End Sub
    Private Sub tspMenuItemCheckIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemCheckIn.Click
        If m_state.DMID = 0 Then
            ' 检入,没有选择行（文档）
            DocCheckIn2()
        Else
            DocCheckIn(m_state.DMID)
        End If
    End Sub
    ''' <summary>
    ''' Requires write permission on the folder. It collects ids from the grid and opens the
    ''' check-in dialog for them. On OK it reloads, then updates the rows whose ids the dialog
    ''' returns in NotExtDocIds.
    ''' </summary>
    Private Sub DocCheckIn(ByVal dmId As Integer)
        If Not UserAuthOnFolder().w Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(MSG_NO_PERM, "检入"))
            Exit Sub
        End If
        Dim frm As frmDm_CheckIn
        Dim opIds As String = GetOpIdsFromGrd(1)

        If opIds = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(gcMsgNoSelected, "检入"))
            Exit Sub
        End If
        frm = New frmDm_CheckIn
        If frm.ShowAndReturn(, opIds, dmId) = System.Windows.Forms.DialogResult.OK Then
            RefreshData()
            '非本文件夹下检出文档状态可能改变
            ChangeDocState_Loc(frm.NotExtDocIds)
        End If
        frm = Nothing
    End Sub
    Private Shared Sub DocCheckIn2()
    End Sub

    ''' <summary>
    ''' In multi-select mode, returns the checked rows' ids joined by commas, skipping rows whose
    ''' state text is the extern-disabled string: checked rows 12 and 15 build ",12,15", which
    ''' becomes "12,15". Otherwise it returns the current row's id. An empty result means nothing
    ''' usable was selected.
    ''' </summary>
    Private Function GetOpIdsFromGrd(ByVal state As Integer) As String
        Dim r As Integer
        Dim sIds As String = ""

        With UoData.dataGrid
            If .ChkMultiSelect Then
                For r = 0 To UoData.dataGrid.Rows.Count - 1
                    If UoData.dataGrid.Checked(r) _
                    AndAlso UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.STATE)) <> ResourceControl.LoadResString(gcDocStatesText_ExternDisable) Then
                        sIds &= "," & UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCID))
                    End If
                Next
                If sIds <> "" Then sIds = sIds.Substring(1) '去除第一个","
            Else
                sIds = UoData.dataGrid.Text(UoData.dataGrid.CurrentRow.Index, GetColIndex(CESEnum_DOCCOLS_DM.DOCID))
            End If
        End With

        Return sIds
    End Function

    ''' <summary>
    ''' The list is wrapped in commas so ids match whole: ",12,15," contains ",12," but not ",1,".
    ''' Each matched row gets the "Doc" icon and the cancelled state text. Its id is removed from
    ''' the set, and the loop stops once only "," remains. Cells are 0-based, so one is subtracted
    ''' from each 1-based position.
    ''' </summary>
    Private Sub ChangeDocState_Loc(ByVal ids As String)
        Dim sIds As String = "," & ids & ","

        For r As Integer = 0 To UoData.dataGrid.RowCount - 1
            If sIds.Contains("," & UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCID)) & ",") Then
                UoData.dataGrid.Rows(r).Cells(GetColIndex(CESEnum_DOCCOLS_DM.CheckStat) - 1).Value = imlIcon.Images("Doc")

                sIds = sIds.Replace("," & UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCID)) & ",", ",")
                UoData.dataGrid.Rows(r).Cells(GetColIndex(CESEnum_DOCCOLS_DM.STATE) - 1).Value = ResourceControl.LoadResString(gcDocStatesText_Cancel, "远程")
            End If
            If sIds = "," Then Exit For
        Next r

    End Sub

    Private Sub tspButDocCheckOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButDocCheckOut.Click
        DocCheckOut()
    End Sub

    Private Sub tspMenuItemCheckOut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemCheckOut.Click
        DocCheckOut()
    End Sub

    ''' <summary>
    ''' A comma in the ids means several documents: dialog mode 2 gets the folder id and the id
    ''' list. One document uses mode 0 with the integer id. RefreshData runs at the end whatever the
    ''' dialog returns.
    ''' </summary>
    Private Sub DocCheckOut()
        If Not UserAuthOnFolder().w Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(MSG_NO_PERM, "检出"))
            Exit Sub
        End If
        Dim frm As frmDm_DmCheckOut
        Dim opIds As String = GetOpIdsFromGrd(0)
        If opIds = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(gcMsgNoSelected, "检出"))
            Exit Sub
        End If
        frm = New frmDm_DmCheckOut
        If opIds.Contains(",") Then ' 检出多个文档
            If frm.ShowAndReturn(2, m_state.FOLDERID, opIds) = System.Windows.Forms.DialogResult.OK Then
                '非本文件夹下检出文档状态可能改变
                If frm.NotExtDocIds <> "" Then ChangeDocState_DM(frm.NotExtDocIds)
            End If
        Else ' 检出一个文档
            If frm.ShowAndReturn(0, CInt(opIds), "") = System.Windows.Forms.DialogResult.OK Then
                RefreshData()
                '非本文件夹下检出文档状态可能改变
                If frm.NotExtDocIds <> "" Then ChangeDocState_DM(frm.NotExtDocIds)
            End If
        End If
        RefreshData()
    End Sub

    ''' <summary>
    ''' Uses the same comma matching as ChangeDocState_Loc, but marks rows with the "DocOutBound"
    ''' icon and the checked-out state text.
    ''' </summary>
    Private Sub ChangeDocState_DM(ByVal ids As String)
        Dim sIds As String = "," & ids & ","

        For r As Integer = 0 To UoData.dataGrid.RowCount - 1
            If sIds.Contains("," & UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCID)) & ",") Then
                UoData.dataGrid.Rows(r).Cells(GetColIndex(CESEnum_DOCCOLS_DM.CheckStat) - 1).Value = imlIcon.Images("DocOutBound")
                UoData.dataGrid.Rows(r).Cells(GetColIndex(CESEnum_DOCCOLS_DM.STATE) - 1).Value = ResourceControl.LoadResString(gcDocStatesText_Loc, "检出")
                sIds = sIds.Replace("," & UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCID)) & ",", ",")
            End If

            If sIds = "," Then Exit For
        Next r

    End Sub

    Private Sub tspButDocCnlCheckOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButDocCnlCheckOut.Click
        DocCnlCheckOut()
    End Sub

    Private Sub tspMenuItemCnlCheckOut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemCnlCheckOut.Click
        DocCnlCheckOut()
    End Sub

    ''' <summary>
    ''' Requires write permission and reloads only when the dialog returns OK.
    ''' </summary>
    Private Sub DocCnlCheckOut()
        If Not UserAuthOnFolder().w Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(MSG_NO_PERM, "取消检出"))
            Exit Sub
        End If
        Dim frm As frmDm_CancelCheckOut
        Dim ids As String = GetOpIdsFromGrd(1)
        If ids = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(gcMsgNoSelected, "取消检出"))
            Exit Sub
        End If
        frm = New frmDm_CancelCheckOut
        If frm.ShowAndReturn(, ids) = System.Windows.Forms.DialogResult.OK Then
            RefreshData()
        End If
    End Sub

    Private Sub tspButDocDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButDocDelete.Click
        DocDelete()
    End Sub

    Private Sub tspMenuItemDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemDelete.Click
        DocDelete()
    End Sub

    ''' <summary>
    ''' Asks once to confirm, then asks again for each document that has cases from GetRcForDoc or
    ''' documents from GetAllBeLinked. For a single row, declining either prompt exits without a
    ''' reload. For checked rows, declining skips that row. A False result from DelDoc stops the
    ''' loop and skips the reload. With no checked rows, a message is shown and the grid still
    ''' reloads.
    ''' </summary>
    Private Sub DocDelete()
        If Not UserAuthOnFolder().w Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(MSG_NO_PERM, "删除文档"))
            Exit Sub
        End If

        Dim oDoc As New DmDoc(g_newConnState)
        Dim mbtn As Windows.Forms.MessageBoxButtons = MessageBoxButtons.YesNo

        ' Both helper objects are connected to the shared connection before the per-row checks use
        ' them.
        Dim oDocs As New ESDm.DmDocs(False)
        Dim os As New cRelaMgr
        os.Connect(g_newConnState)
        oDocs.Connect(g_newConnState)
        Dim flag As Boolean = True
        If ErrorControl.EchoMsg(ResourceControl.LoadResString(gcDoc024Text), mbtn).Equals(DialogResult.Yes) Then
            Dim iCheckCnt As Integer
            If Not UoData.dataGrid.ChkMultiSelect Then
                ' 删除一个
                Dim rcs As cRepCases = os.GetRcForDoc(CInt(UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID))))
                If rcs.Count > 0 Then
                    If ErrorControl.EchoMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(gcRelaRepCase_DelDoc), _
                    UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME))), mbtn).Equals(DialogResult.No) Then
                        Exit Sub
                    End If
                End If

                oDocs.GetAllBeLinked(CInt(UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID))), False)
                If oDocs.Count > 0 Then
                    If ErrorControl.EchoMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(gcRelaDoc_DelDoc), _
                      UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME))), mbtn).Equals(DialogResult.No) Then
                        Exit Sub
                    End If
                End If
                DelDoc(oDoc, CInt(UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID))))
            Else
                iCheckCnt = 0
                ' 删除多个
                For r As Integer = 0 To UoData.dataGrid.Rows.Count - 1
                    If UoData.dataGrid.Checked(r) Then
                        iCheckCnt += 1
                        Dim rcs As cRepCases = os.GetRcForDoc(CInt(UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCID))))
                        If rcs.Count > 0 Then
                            If ErrorControl.EchoMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(gcRelaRepCase_DelDoc), _
                             UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME))), mbtn).Equals(DialogResult.No) Then
                                Continue For
                            End If
                        End If

                        '删除关联性检查
                        oDocs.GetAllBeLinked(CInt(UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCID))), False)
                        If oDocs.Count > 0 Then
                            If ErrorControl.EchoMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(gcRelaDoc_DelDoc), _
                             UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME))), mbtn).Equals(DialogResult.No) Then
                                Continue For
                            End If
                        End If

                        If Not DelDoc(oDoc, CInt(UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCID)))) Then
                            flag = False
                            Exit For
                        End If
                    End If
                Next r
                If iCheckCnt = 0 Then
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(gcMsgNoSelected, "删除"))
                End If
            End If
            '确定删除时才需要刷新
            If flag Then
                RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates the document object if the caller passed Nothing; because the parameter is ByRef,
    ''' the caller reuses it for later rows. A load failure is shown and returns True, so a batch
    ''' goes on. A delete failure is shown and returns False only for error numbers 10061 and 10035,
    ''' which makes DocDelete stop its loop.
    ''' </summary>
    Private Shared Function DelDoc(ByRef oDoc As DmDoc, ByVal docId As Integer) As Boolean
        If oDoc Is Nothing Then
            oDoc = New DmDoc(g_newConnState)
        End If
        If Not oDoc.GetOne(docId, False) Then
            ErrorControl.EchoError(oDoc)
            Return True
        End If
        If Not oDoc.Delete() Then
            ErrorControl.EchoError(oDoc)
            If oDoc.ErrNumber = 10061 Or oDoc.ErrNumber = 10035 Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shows the log for the current row's document.
    ''' </summary>
    Private Sub tspButDocRecords_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButDocRecords.Click
        ShowDmLogs(CInt(UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID))), _
        UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME)), CESENUM_DMLOG_OBJTYPE.Doc)
    End Sub

    Private Sub tspMenuItemRecords_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemRecords.Click
        ShowDmLogs(CInt(UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID))), _
        UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME)), CESENUM_DMLOG_OBJTYPE.Doc)
    End Sub


    ''' <summary>
    ''' Passes the selected node's document-manager and folder types when a document-manager id is
    ''' set. Otherwise it passes Doc and FolderR.
    ''' </summary>
    Private Sub ShowDmLogs(ByVal objectId As Integer, ByVal objectName As String, ByVal objectType As CESENUM_DMLOG_OBJTYPE)
        Dim f As New frmDm_showDmLogs
        f.ShowAndReturn(objectId, objectName, objectType, _
        IIf(m_state.DMID <> 0, m_state.DMType, DMTvType.Doc), _
        IIf(m_state.DMID <> 0, m_state.FolderType, DMTvType.FolderR))

        f = Nothing
    End Sub


    Private Sub tspButDocRelatedDocs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButDocRelatedDocs.Click
        DocRelatedDocs()
    End Sub

    Private Sub tspMenuItemDocRelatedDocs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemDocRelatedDocs.Click
        DocRelatedDocs()
    End Sub

    ''' <summary>
    ''' With no selected row the method returns early. The document id is passed to the dialog as
    ''' the grid's text.
    ''' </summary>
    Private Sub DocRelatedDocs()
        '修复相关文档，在右键相关文档是全部文档的RowIndex: -1
        If UoData.dataGrid.SelectedRows.Count = 0 Then Exit Sub

        Dim f As New frmDm_RelationDoc
        Dim docId As String
        Dim docName As String
        docId = UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID))
        docName = UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME))
        f.ShowAndReturn(DMRefTypes.Doc_Doc, docId, docName, m_state.DMType, m_state.FolderType, True)
    End Sub

    Private Sub tspButDocRelatedForm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButDocRelatedForm.Click
        DocRelatedForm()
    End Sub

    Private Sub tspMenuItemDocRelatedForm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemDocRelatedForm.Click
        DocRelatedForm()
    End Sub

    ''' <summary>
    ''' Opens the dialog for the current row's document. Exceptions are shown with error number -1
    ''' and the exception source.
    ''' </summary>
    Private Sub DocRelatedForm()
        Dim frm As frmDm_DocRelaRepCase
        Try
            frm = New frmDm_DocRelaRepCase
            If frm.ShowAndReturn(CInt(UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID))), UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME))) = System.Windows.Forms.DialogResult.OK Then
            End If
        Catch ex As System.Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source)
        End Try

        frm = Nothing
    End Sub

    Private Sub tspButDocRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspButDocRename.Click
        DocRename()
    End Sub

    Private Sub tspMenuItemRename_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemRename.Click
        DocRename()
    End Sub

    ''' <summary>
    ''' Requires write permission. On OK, the current row's name and file-name cells are set from
    ''' docName and filenameUser without reloading the page.
    ''' </summary>
    Private Sub DocRename()
        If Not UserAuthOnFolder().w Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(MSG_NO_PERM, "重命名"))
            Exit Sub
        End If
        Dim docId As Integer
        Dim docName As String
        Dim filenameUser As String
        docId = CInt(UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID)))
        docName = UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME))
        filenameUser = UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.FILENAME))

        Dim frm As New frmDm_DmDocReName
        If frm.ShowAndReturn(docId, docName, filenameUser) = System.Windows.Forms.DialogResult.OK Then
            UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCNAME)) = docName
            UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.FILENAME)) = filenameUser
        End If

    End Sub

    ''' <summary>
    ''' When the toolbar is shown, the grid starts just below the toolstrip and loses its height.
    ''' When hidden, the grid starts at the top and fills the splitter's height.
    ''' </summary>
    Private Sub uo_DmsData_NeedToolBar(ByVal isShow As Boolean) Handles Me.NeedToolBar
        If isShow Then
            UoData.Location = New Point(0, tsrOperations.Height)
            UoData.Height = splDms.Height - tsrOperations.Height
            tsrOperations.Visible = isShow
        Else
            UoData.Location = New Point(0, 0)
            UoData.Height = splDms.Height
            tsrOperations.Visible = isShow
        End If
    End Sub

#Region "四个批量操作事件"

    Private Sub tspMenuItemMoveDoc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemMoveDoc.Click
        ChangeDoc()
    End Sub

    Private Sub tspButMoveDoc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ChangeDoc()
    End Sub

#End Region
    ''' <summary>
    ''' 移动文档
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChangeDoc()
        Dim oDoc As ESDm.DmDoc

        Dim frm As frmDm_SelDmFolder
        Dim iSelDmId As Integer
        Dim iSelFolderId As Integer
        Dim iSeldeFolderId As Integer

        If Not UserAuthOnFolder().w Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(MSG_NO_PERM, "移动文档"))
            Exit Sub
        End If
        Try
            frm = New frmDm_SelDmFolder
            iSelDmId = CInt(IIf(m_state.DMID <> 0, m_state.DMID, UoData.dataGrid.Text(UoData.dataGrid.CurrentRowIndex, GetColIndex(CESEnum_DOCCOLS_DM.REPID) + 1)))
            iSelFolderId = CInt(IIf(m_state.FOLDERID <> 0, m_state.FOLDERID, UoData.dataGrid.Text(UoData.dataGrid.CurrentRowIndex, GetColIndex(CESEnum_DOCCOLS_DM.FOLDERID) + 1)))
            ' 如果选中文件夹，则传文档cabid，目录folderId
            iSeldeFolderId = iSelFolderId
            If frm.ShowAndReturn(iSeldeFolderId, iSelDmId) = DialogResult.OK AndAlso iSeldeFolderId <> iSelFolderId Then
                oDoc = New ESDm.DmDoc(g_newConnState)
                If UoData.dataGrid.ChkMultiSelect Then
                    For r As Integer = 0 To UoData.dataGrid.Rows.Count - 1
                        If UoData.dataGrid.Checked(r) Then
                            If Not imlIcon.Images("ChkOutDoc").Equals(UoData.dataGrid.Rows(r).Cells(GetColIndex(CESEnum_DOCCOLS_DM.CheckStat) - 1).Value) Then
                                oDoc.docId = CInt(UoData.dataGrid.Text(r, GetColIndex(CESEnum_DOCCOLS_DM.DOCID)))
                                If Not oDoc.ChangeFolder(iSeldeFolderId) Then
                                    ErrorControl.EchoError(oDoc)
                                End If
                            End If
                        End If
                    Next
                Else
                    oDoc.docId = CInt(UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID)))
                    If Not oDoc.ChangeFolder(iSeldeFolderId) Then
                        ErrorControl.EchoError(oDoc)
                    End If
                End If

                RefreshData()
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source)
        End Try

    End Sub

    Private Sub tspMenuItemDocDependStru_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspMenuItemDocDependStru.Click
        ShowDependStru()
    End Sub

    Private Sub tspButDocDependStru_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tspButDocDependStru.Click
        ShowDependStru()
    End Sub

    ''' <summary>
    ''' Opens the dependency dialog for the current row's document and shows a message when it
    ''' returns OK.
    ''' </summary>
    Private Sub ShowDependStru()
        Dim frm As New frmDm_DependStru
        Dim iRet As Integer
        iRet = frm.ShowAndReturn(CInt(UoData.dataGrid.Text(GetColIndex(CESEnum_DOCCOLS_DM.DOCID))))
        If iRet = DialogResult.OK Then
            '显示依赖关系
            ErrorControl.EchoMsg(ResourceControl.LoadResString(gcDocDependStru))
        End If
    End Sub

#End Region

#Region "UserAuthOnFolder"
    ''' <summary>
    ''' Builds a rights object, calls Init(True, False, False), and passes it to GetUseAuth for the
    ''' current user. The folder is m_state.FOLDERID, or the current row's grid value when that is
    ''' 0. Callers use only the write flag w.
    ''' </summary>
    Private Function UserAuthOnFolder() As DmFolderUseAuth
        Dim folderUseAuth As New DmFolderUseAuth(True, True)
        folderUseAuth.Init(True, False, False)

        Dim oDmFolder As New ESDm.DmFolder(g_newConnState)
        If m_state.FOLDERID = 0 Then
            oDmFolder.GetUseAuth(folderUseAuth, g_newConnState.loginInfo.userId, CInt(UoData.dataGrid.Text(UoData.dataGrid.CurrentRowIndex, GetColIndex(CESEnum_DOCCOLS_DM.FOLDERID) + 1)))
        Else
            oDmFolder.GetUseAuth(folderUseAuth, g_newConnState.loginInfo.userId, m_state.FOLDERID)
        End If

        Return folderUseAuth
    End Function
#End Region

    ''' <summary>
    ''' Loads the tree lazily: if the expanding node's first child is the "empty" placeholder, the
    ''' subfolders for the path id in its tooltip are fetched. The placeholder is removed before
    ''' they are added. AddNode places each folder under its parent by path id. The Finally block
    ''' restores the cursor on every exit path.
    ''' </summary>
    Private Sub tvwDms_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwDms.BeforeExpand
        Try
            Dim oParent As TreeNode = e.Node.Nodes(0)
            If oParent Is Nothing Then Exit Sub
            If Not oParent.Text = "empty" Then Exit Sub
            Dim toolTipText As String = oParent.ToolTipText
            WaitCursor()
            Dim fs As New DmFolders(g_newConnState)
            If Not fs.GetAllWithAuth(g_newConnState.loginInfo.userId, False, True, toolTipText) Then
                ErrorControl.EchoError(fs.ErrNumber, fs.ErrDescription)
                Exit Sub
            End If
            e.Node.Nodes.Remove(oParent)
            Dim selectedKey As String = ""
            For Each f As DmFolder In fs.List
                AddNode(f, selectedKey)
            Next

        Catch ex As Exception
            ApplyCursor()
            ErrorControl.EchoError(ex)
        Finally
            ApplyCursor()
        End Try
    End Sub

    ''' <summary>The wait cursor while the documents load, and the normal one after.</summary>
    Private Sub WaitCursor()
        Cursor = Cursors.WaitCursor
    End Sub

    ''' <summary>
    ''' Called after loading by tvwDms_AfterSelect and tvwDms_BeforeExpand to restore the default
    ''' cursor.
    ''' </summary>
    Private Sub ApplyCursor()
        Cursor = Cursors.Default
    End Sub
End Class
