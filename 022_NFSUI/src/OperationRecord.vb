''' <summary>
''' The history window: page 1 the operation log, page 2 the downloads and page 3 the uploads, one
''' progress panel (FileLoadPromptFrm) for each transfer. Closing it only hides it.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Class OperationRecord
    Inherits Form

    Friend Tabs As New TabControl With {.Dock = DockStyle.Fill}
    Friend LogList As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
    Friend DownloadList As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
    Friend UploadList As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
    Private m_EventSource As EventSrc

    Public Sub New()
        Text = My.Resources.Res.S00072
        ClientSize = New Size(600, 400)
        LogList.Columns.Add("时间", 130)
        LogList.Columns.Add("操作", 90)
        LogList.Columns.Add("内容", 250)
        LogList.Columns.Add("结果", 120)
        For Each page As Control In New Control() {LogList, DownloadList, UploadList}
            Tabs.TabPages.Add(New TabPage())
            Tabs.TabPages(Tabs.TabPages.Count - 1).Controls.Add(page)
        Next
        Tabs.TabPages(0).Text = My.Resources.Res.S00072
        Tabs.TabPages(1).Text = My.Resources.Res.S00071
        Tabs.TabPages(2).Text = My.Resources.Res.S00070
        Controls.Add(Tabs)
    End Sub

    Public Overloads Sub Show(ByVal page As Integer)
        Tabs.SelectedIndex = page - 1
        Show()
    End Sub

    Public Sub SetEventSource(ByVal EventSource As EventSrc)
        m_EventSource = EventSource
    End Sub

    ''' <summary>Adds the progress panel of the transfer at index to the download or upload page.</summary>
    Public Sub DetectedFileLoadTask(ByVal NFS_Manager As ClESNfs.NFS_Cmd, ByVal index As Integer)
        Dim panel As New FileLoadPromptFrm(NFS_Manager, index)
        panel.SetEventSource(m_EventSource)
        panel.SetOperationRecord(Me)
        If panel.Mode = 0 Then
            DownloadList.Controls.Add(panel)
        Else
            UploadList.Controls.Add(panel)
        End If
        panel.ReadyGo()
    End Sub

    Public Sub AddOperationRecord(ByVal operation As String, ByVal detail As String, ByVal errNumber As Integer, ByVal result As String, ByVal tag As Object)
        Dim item As ListViewItem = LogList.Items.Insert(0, Now.ToString())
        item.SubItems.Add(operation)
        item.SubItems.Add(detail)
        item.SubItems.Add(result)
        item.Tag = tag
        If errNumber <> 0 Then item.ForeColor = Color.Red
    End Sub

    Private Sub OperationRecord_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing AndAlso Not Modal Then
            e.Cancel = True
            Hide()
        End If
    End Sub

End Class
