' Coordinates a local-file explorer and a remote explorer hosted in one COM-visible class by
' relaying their events to each other: drag-uploads, download-task checks, task states, working
' paths and progress ticks. Finished transfers are reported to a single OperationRecord window,
' which the menu handlers show in different views. A search bar (Panel1) targets either pane. The
' LocalOrRemote checkbox picks the pane, Search.Tag marks a search in progress, and the handlers
' keep both explorers' SearchStatus, the 搜索 menu item and the panel's visibility in step. On load,
' both explorers get the same record window, and the remote explorer and that window share one
' EventSrc.
Imports ClESNfs.ClEsData
Imports System.Runtime.InteropServices
<ComVisible(True)>
Partial Public Class NFSUI
    ''' <summary>
    ''' 操作日志显示窗口
    ''' </summary>
    ''' <remarks></remarks>
    Private OperationHistoryFrm As New OperationRecord()

    '保存事件源
    Private EventSource As New EventSrc()

    '系统的状态改变了（任可系统级别的改变都认为是状态改变）
    Public Event LoadStateTick()

    ''' <summary>
    ''' A drag-upload that the local pane has checked is passed on unchanged, with the same sender
    ''' and drag arguments, to the remote pane, which takes it as an upload.
    ''' </summary>
    Private Sub LocalExplorer1_CheckedUpLoadOperation1(sender As System.Object, e As System.Windows.Forms.DragEventArgs) Handles LocalExplorer1.CheckedUpLoadOperation
        RemoteExplorer1.AcceptorUpLoadOperation(sender, e)
    End Sub
    '从服务器上传的任务已经完成
    Private Sub RemoteExplorer1_AfterUpLoadTask(index As Integer) Handles RemoteExplorer1.AfterUpLoadTask
        ' The remote explorer's manager is passed along with the task index so the record window
        ' can find the finished task.
        OperationHistoryFrm.DetectedFileLoadTask(RemoteExplorer1.m_NFS_Manager, index)
    End Sub

    '获取下载任务的状态
    Private Sub LocalExplorer1_GiveThisTaskState1(index As Integer, ByRef state As ClESNfs.ClCLSS) Handles LocalExplorer1.GiveThisTaskState
        ' The task state is read from the remote explorer's default indexer and goes back to the
        ' local explorer through the ByRef parameter. Each query also raises LoadStateTick so
        ' outside listeners refresh.
        state = RemoteExplorer1(index)
        RaiseEvent LoadStateTick()
    End Sub


    '循环显示进度
    Private Sub RemoteExplorer1_LoadStateTick() Handles RemoteExplorer1.LoadStateTick
        ' Re-raises the remote explorer's tick as this class's own LoadStateTick.
        RaiseEvent LoadStateTick()
    End Sub

    '本地目录传过来的持久化目录
    Private Sub LocalExplorer1_WorkPathChange(CurrentWorkPath As String) Handles LocalExplorer1.WorkPathChange
        ' Keeps the remote explorer told of the local pane's current directory.
        RemoteExplorer1.LocalCurrentWorkPath = CurrentWorkPath
    End Sub


    '完成下载任务
    Private Sub RemoteExplorer1_AfterDownLoadTask(index As Integer, Task_OpenFile As Boolean) Handles RemoteExplorer1.AfterDownLoadTask
        ' The local pane is notified before the record window logs the task.
        LocalExplorer1.HasAnNewDownLoadTask(index, Task_OpenFile)
        OperationHistoryFrm.DetectedFileLoadTask(RemoteExplorer1.m_NFS_Manager, index)
    End Sub

    '是否需要拒绝映射，并创建新的下载任务
    Private Sub RemoteExplorer1_BeforeDownLoadTask(path As String, name As String, type As Integer, length As Long, ByRef cancel As Boolean) Handles RemoteExplorer1.BeforeDownLoadTask
        ' Whatever FindNewDownLoadTask returns becomes cancel; True stops the remote explorer from
        ' creating the download task.
        cancel = LocalExplorer1.FindNewDownLoadTask(path, name, type, length)
    End Sub

    Private Sub RemoteExplorer1_WorkPathChange(CurrentWorkPath As String) Handles RemoteExplorer1.WorkPathChange
        LocalExplorer1.RemoteCurrentWorkPath = CurrentWorkPath
    End Sub


    '显示在线日志
    Private Sub 查看日志ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 查看日志ToolStripMenuItem.Click
        ' The argument picks the view: 1 for the log, 2 for the download list, 3 for the upload
        ' list, as in the neighbouring handlers.
        OperationHistoryFrm.Show(1)
        OperationHistoryFrm.BringToFront()
    End Sub

    ''' <summary>
    ''' Only raises the record window; it is not shown if it is hidden.
    ''' </summary>
    Private Sub ToolStripSplitButton1_ButtonClick(sender As System.Object, e As System.EventArgs) Handles ToolStripSplitButton1.ButtonClick
        OperationHistoryFrm.BringToFront()

    End Sub

    '显示下载列表
    Private Sub 查看下载列表ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 查看下载列表ToolStripMenuItem.Click
        OperationHistoryFrm.Show(2)
        OperationHistoryFrm.BringToFront()
    End Sub

    '显示上传列表
    Private Sub ToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItem1.Click
        OperationHistoryFrm.Show(3)
        OperationHistoryFrm.BringToFront()
    End Sub

    Public Sub LogIn(LoginServer As String, port As Short, proxyInfo As String, sessionId As String, user As String, pwd As String, userName As String)
        RemoteExplorer1.LogIn(LoginServer, port, proxyInfo, sessionId, user, pwd, userName)
    End Sub

    Public WriteOnly Property ServerListXML() As String
        Set(ByVal srvList As String)
            RemoteExplorer1.ServerListXML = srvList
        End Set
    End Property

    Public ReadOnly Property OperationRecordXML() As String
        Get
            Return RemoteExplorer1.OperationRecordXML()
        End Get
    End Property




    Private Sub 上传列表ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 上传列表ToolStripMenuItem.Click
        ' When hidden, the window opens modally, and ShowDialog returns only after it is closed.
        If Not OperationHistoryFrm.Visible Then OperationHistoryFrm.ShowDialog()
        OperationHistoryFrm.BringToFront()
    End Sub

    Private Sub 下载列表ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 下载列表ToolStripMenuItem.Click
        If Not OperationHistoryFrm.Visible Then OperationHistoryFrm.ShowDialog()
        OperationHistoryFrm.BringToFront()
    End Sub

    Private Sub 日志ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 日志ToolStripMenuItem.Click
        If Not OperationHistoryFrm.Visible Then OperationHistoryFrm.ShowDialog()
        OperationHistoryFrm.BringToFront()
    End Sub

    Private Sub 服务器目录ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 服务器目录ToolStripMenuItem.Click
        ' Unchecking the item collapses the server pane. If that leaves both pane items unchecked,
        ' the local item is checked again so at least one stays checked.
        SplitContainer1.Panel2Collapsed = Not 服务器目录ToolStripMenuItem.Checked
        If Not 服务器目录ToolStripMenuItem.Checked And Not 本地目录ToolStripMenuItem.Checked Then
            本地目录ToolStripMenuItem.Checked = True
        End If
    End Sub

    Private Sub 本地目录ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 本地目录ToolStripMenuItem.Click
        SplitContainer1.Panel1Collapsed = Not 本地目录ToolStripMenuItem.Checked
        If Not 服务器目录ToolStripMenuItem.Checked And Not 本地目录ToolStripMenuItem.Checked Then
            服务器目录ToolStripMenuItem.Checked = True
        End If
    End Sub

    Private Sub 状态栏ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 状态栏ToolStripMenuItem.Click
        ' The status strip's visibility follows the menu item's check state.
        StatMain.Visible = 状态栏ToolStripMenuItem.Checked
    End Sub

    Private Sub 搜索ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 搜索ToolStripMenuItem.Click
        ' Checking starts search mode through the local explorer. Unchecking closes the whole
        ' search through CloseSearch_Click.
        If 搜索ToolStripMenuItem.Checked Then
            LocalExplorer1.SearchStatus = CheckState.Checked
        Else
            CloseSearch_Click(sender, e)
        End If
    End Sub

    Private Sub Search_Click(sender As System.Object, e As System.EventArgs) Handles Search.Click
        Try
            ' A Tag that is False or Nothing (CBool gives False) means idle, so this click starts
            ' a search. Disabling LocalOrRemote keeps the target from being switched while a
            ' search starts.
            If Not CBool(Search.Tag) Then
                Search.Tag = True
                Search.Text = My.Resources.Res.S00026
                LocalOrRemote.Enabled = False
                If Not LocalOrRemote.Checked Then
                    ' A local search takes the typed path, a 0 argument and the case flag. A
                    ' remote search takes the selected ServerObjectInfo and has no case flag.
                    LocalExplorer1.StartSearch(Range.Text, MatchValue.Text, 0, SubFolders.Checked, CaseSentive.Checked)
                Else
                    RemoteExplorer1.StartSearch(Range.SelectedItem, MatchValue.Text, SubFolders.Checked)
                End If


            ElseIf CBool(Search.Tag) Then

                If Not LocalOrRemote.Checked Then
                    LocalExplorer1.StopSearch()
                Else
                    RemoteExplorer1.StopSearch()
                End If
            Else
                Exit Sub
            End If
            ' Both branches fall through to here, so the button returns to idle as soon as
            ' StartSearch or StopSearch returns.
            Search.Tag = False
            Search.Text = My.Resources.Res.S00021
            LocalOrRemote.Enabled = True
        Catch ex As Exception
            ' If an exception is thrown after Tag was set True, the reset lines above are skipped.
            MsgBox(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Stops searching in both panes and clears both SearchStatus values. The If guards avoid
    ''' needless sets. Hiding Panel1 fires Panel1_VisibleChanged, which turns SystemAtSearchState
    ''' off in both explorers.
    ''' </summary>
    Private Sub CloseSearch_Click(sender As System.Object, e As System.EventArgs) Handles CloseSearch.Click
        LocalExplorer1.StopSearch()
        RemoteExplorer1.StopSearch()
        LocalExplorer1.Focus()
        If RemoteExplorer1.SearchStatus = CheckState.Checked Then RemoteExplorer1.SearchStatus = CheckState.Unchecked
        If LocalExplorer1.SearchStatus = CheckState.Checked Then LocalExplorer1.SearchStatus = CheckState.Unchecked
        If 搜索ToolStripMenuItem.Checked Then 搜索ToolStripMenuItem.Checked = False
        If Panel1.Visible Then Panel1.Visible = False

    End Sub

    Private Sub Range_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles Range.SelectedIndexChanged
        ' Only a remote search copies the chosen server into the remote explorer's search path.
        If Not LocalOrRemote.Checked Then
            Exit Sub
        End If
        RemoteExplorer1.SearchPath.Text = Range.Text

    End Sub

    Private Sub LocalOrRemote_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles LocalOrRemote.CheckedChanged
        ' Ignored while the search bar is hidden.
        If Not Panel1.Visible Then Exit Sub
        Try
            If LocalOrRemote.Checked Then

                RemoteExplorer1.SearchStatus = CheckState.Checked

                LocalExplorer1.SearchStatus = CheckState.Unchecked
                ' For a remote search, Range becomes a fixed drop-down holding only server
                ' entries. If the list is empty, SelectedIndex = 0 throws, and the Catch below
                ' shows the message.
                Range.DropDownStyle = ComboBoxStyle.DropDownList
                Range.Items.Clear()
                Dim itm As ServerObjectInfo
                For Each itm In RemoteExplorer1.GetServerList
                    Range.Items.Add(itm)
                Next
                ' Setting the index raises SelectedIndexChanged, which copies the server into
                ' RemoteExplorer1.SearchPath because LocalOrRemote is checked.
                Range.SelectedIndex = 0
            Else

                LocalExplorer1.SearchStatus = CheckState.Checked
                RemoteExplorer1.SearchStatus = CheckState.Unchecked

                ' For a local search, Range is editable again and starts with the single default
                ' resource entry.
                Range.DropDownStyle = ComboBoxStyle.DropDown
                Range.Items.Clear()

                Range.Items.Add(My.Resources.Res.S00001)
                Range.SelectedIndex = 0
            End If

        Catch ex As System.Exception
            MsgBox(ex.Message)

        End Try

    End Sub

    Private Sub LocalExplorer1_SearchStatusChange(state As CheckState) Handles LocalExplorer1.SearchStatusChange
        If state = CheckState.Checked Then
            If Not 搜索ToolStripMenuItem.Checked Then
                搜索ToolStripMenuItem.Checked = True
            End If
            If Not Panel1.Visible Then
                Panel1.Visible = True
            End If
            ' Searching from the local pane forces the target to local.
            LocalOrRemote.Checked = False
        Else
            ' Search closes only once neither explorer is in search state.
            If RemoteExplorer1.SearchStatus = CheckState.Unchecked Then
                CloseSearch_Click(Nothing, EventArgs.Empty)
            End If
        End If
    End Sub

    Private Sub RemoteExplorer1_SearchStatusChange(value As CheckState) Handles RemoteExplorer1.SearchStatusChange
        If value = CheckState.Checked Then
            If Not 搜索ToolStripMenuItem.Checked Then
                搜索ToolStripMenuItem.Checked = True
            End If
            If Not Panel1.Visible Then
                Panel1.Visible = True
            End If
            ' If LocalOrRemote is already checked, setting it again would raise no CheckedChanged,
            ' so the handler is called directly to reload the server list.
            If LocalOrRemote.Checked Then
                LocalOrRemote_CheckedChanged(Nothing, Nothing)

            Else
                LocalOrRemote.Checked = True
            End If
        Else
            If LocalExplorer1.SearchStatus = CheckState.Unchecked Then
                CloseSearch_Click(Nothing, EventArgs.Empty)
            End If
        End If
    End Sub

    Private Sub Panel1_VisibleChanged(sender As System.Object, e As System.EventArgs) Handles Panel1.VisibleChanged
        ' Each time the bar appears, the Search button is reset to its idle text and a False Tag.
        If Panel1.Visible Then
            Search.Text = My.Resources.Res.S00021
            Search.Tag = False
        End If
        LocalExplorer1.SystemAtSearchState = Panel1.Visible
        RemoteExplorer1.SystemAtSearchState = Panel1.Visible
    End Sub
    ''' <summary>
    ''' Puts default resource texts into Range and MatchValue and sets the Search button to idle.
    ''' </summary>
    Private Sub SearchConditionInit()
        '初始化搜索栏目
        Range.Text = My.Resources.Res.S00001

        MatchValue.Text = My.Resources.Res.S00027

        Search.Text = My.Resources.Res.S00021
        Search.Tag = False
    End Sub

    Private Sub MainFrm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Resets the search bar, then gives the explorers the shared record window and the
        ' EventSrc instance held in the fields above.
        SearchConditionInit()

        '指定展示操作历史的窗口
        RemoteExplorer1.SetOperationRecordFrm = OperationHistoryFrm
        LocalExplorer1.SetOperationRecordFrm = OperationHistoryFrm

        RemoteExplorer1.SetEventSource(EventSource)

        OperationHistoryFrm.SetEventSource(EventSource) '设置事件源
    End Sub

    ''' <summary>
    ''' Empty handler, so entering MatchValue with the mouse does nothing.
    ''' </summary>
    Private Sub MatchValue_MouseEnter(sender As System.Object, e As System.EventArgs) Handles MatchValue.MouseEnter
    End Sub

    ''' <summary>
    ''' InitializeComponent has to run first because the menu items and checkboxes set below are
    ''' created there. The texts that follow come from resources.
    ''' </summary>
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Me.ToolStripMenuItem4.Text = My.Resources.Res.S00069
        Me.上传列表ToolStripMenuItem.Text = My.Resources.Res.S00070
        Me.下载列表ToolStripMenuItem.Text = My.Resources.Res.S00071
        Me.日志ToolStripMenuItem.Text = My.Resources.Res.S00072
        Me.本地目录ToolStripMenuItem.Text = My.Resources.Res.S00064
        Me.服务器目录ToolStripMenuItem.Text = My.Resources.Res.S00065
        Me.状态栏ToolStripMenuItem.Text = My.Resources.Res.S00074
        Me.搜索ToolStripMenuItem.Text = My.Resources.Res.S00021
        Me.帮助ToolStripMenuItem1.Text = My.Resources.Res.S00075
        Me.关于ToolStripMenuItem.Text = My.Resources.Res.S00076
        Me.NFSToolStripMenuItem.Text = My.Resources.Res.S00079
        Me.操作ToolStripMenuItem.Text = My.Resources.Res.S00078
        Me.ToolToolStripMenuItem.Text = My.Resources.Res.S00077
        Me.帮助ToolStripMenuItem.Text = My.Resources.Res.S00075
        Me.SubFolders.Text = My.Resources.Res.S00083
        Me.CaseSentive.Text = My.Resources.Res.S00084
        ' The window title also comes from resources.
        Me.Text = My.Resources.Res.S00080

    End Sub

End Class
