' Shows the live progress of one NFS transfer, which the NFS_Cmd manager tracks at m_index. A
' caller builds the form, supplies the EventSrc and OperationRecord through the two setters, and
' then calls ReadyGo to start Timer1. Each tick reads the transfer's state again and refreshes the
' icon, labels and progress bar. When a tick sees completion or an error, it stops the timer, sets
' Complete and writes one entry to the operation record. Pause_Click chooses one of four EventSrc
' methods by transfer mode and batch flag, so both setters must run before the timer finishes or
' Pause is clicked.
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Public Class FileLoadPromptFrm
    Private EventSource As EventSrc
    Private m_OperationHistoryFrm As OperationRecord
    Private m_NFS_Manager As ClESNfs.NFS_Cmd
    Private m_index As Integer
    ''' <summary>
    ''' Set True by Timer1_Tick when the transfer finishes or fails, and reset to False only by
    ''' ReadyGo.
    ''' </summary>
    Private m_complete As Boolean
    ''' <summary>
    ''' Completed byte count seen at the previous tick, used as the baseline for the speed and
    ''' time-left figures.
    ''' </summary>
    Private before_one_second_complect_size As Long = 0
    Private start_time As Date   '开始传输文件的时间

    ''' <param name="index">存储是在操作记录中的索引号</param>
    Public Sub New(ByVal NFS_Manager As ClESNfs.NFS_Cmd, ByVal index As Integer)
        InitializeComponent()
        m_NFS_Manager = NFS_Manager
        m_index = index
    End Sub

    '////////////////////////////////////////////////////////////////////////
    ''功能：返回文件传输控件传输状态，表示已经完成了文件传输
    '////////////////////////////////////////////////////////////////////////
    Public ReadOnly Property Complete() As Boolean
        Get
            Complete = m_complete
        End Get
    End Property

    '////////////////////////////////////////////////////////////////////////
    ''功能：返回文件上传还是文件下载
    '////////////////////////////////////////////////////////////////////////
    Public ReadOnly Property Mode() As Integer
        Get
            ' Reads the manager's live state on every access. Pause_Click reads it only after
            ' confirming the state exists, because reading .mode on Nothing would throw.
            Mode = m_NFS_Manager.GetLoadState(m_index).mode
        End Get
    End Property

    Public Sub ReadyGo()
        ' Resetting the baseline to zero makes the first tick's speed count every byte already
        ' transferred.
        before_one_second_complect_size = 0
        start_time = Now
        Timer1.Enabled = True
        m_complete = False
    End Sub

    ''' <summary>
    ''' Only stops polling; the form's visible state is left as the last tick drew it.
    ''' </summary>
    Public Sub ReleaseAndClose()
        Timer1.Enabled = False
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim info As New FileDisplayHelpers.SHFILEINFO
        Dim resp As Long
        Dim icn As Icon
        Dim bm As Bitmap
        Dim CurClass As ClESNfs.ClCLSS = m_NFS_Manager.GetLoadState(m_index)

        ' The manager no longer tracks this index, so polling stops without touching the display.
        If CurClass Is Nothing Then
            Timer1.Enabled = False
            Return
        End If

        Try
            ProgressBar1.Value = CurClass.percent
            ' &H100 is SHGFI_ICON, and a nonzero result means info.hIcon holds an icon for the
            ' local file's type. The bitmap is copied before DestroyIcon frees the handle, and the
            ' previous image is disposed first so each tick does not leak a GDI bitmap.
            resp = FileDisplayHelpers.SHGetFileInfo(CurClass.local_path, 0, info, Runtime.InteropServices.Marshal.SizeOf(info), &H100)
            If resp Then
                icn = Icon.FromHandle(info.hIcon)
                bm = icn.ToBitmap
                If PictureBox1.Image IsNot Nothing Then PictureBox1.Image.Dispose()
                PictureBox1.Image = bm
                FileDisplayHelpers.DestroyIcon(info.hIcon)
            Else
                If PictureBox1.Image IsNot Nothing Then PictureBox1.Image.Dispose()
                PictureBox1.Image = Nothing
            End If
            Label1.Text = CurClass.local_path
            Label2.Text = My.Resources.Res.S00003 & GetFormatFileSize(CurClass.total_size) & My.Resources.Res.S00004 & GetFormatFileSize(CurClass.complete_size)
            ' Doubles the byte delta since the last tick to form the rate; for example, 64 KB
            ' gained since the previous tick is shown as 128 KB/s.
            Label2.Text = Label2.Text & My.Resources.Res.S00005 & GetFormatFileSize(2 * (CurClass.complete_size - before_one_second_complect_size)) & "/s"
            ' No progress since the last tick would make the time-left division divide by zero, so
            ' fixed text is shown instead.
            If CurClass.complete_size = before_one_second_complect_size Then
                Label2.Text = Label2.Text & My.Resources.Res.S00007 & My.Resources.Res.S00006
            Else
                ' Example: 1,000,000 bytes remaining with a delta of 100,000 gives 1,000,000 /
                ' 200,000 = 5.
                Label2.Text = Label2.Text & My.Resources.Res.S00007 & GetFormatTime((CurClass.total_size - CurClass.complete_size) / (2 * (CurClass.complete_size - before_one_second_complect_size)))
            End If
            ' Updated only after both the rate and time-left have used the old value.
            before_one_second_complect_size = CurClass.complete_size
            ' For a folder batch, ErrNumber 1 means the whole folder finished, any other nonzero
            ' value is a failure, and 0 means it is still running; percent is not consulted here.
            If CurClass.batch Then
                If CurClass.ErrNumber = 1 Then
                    Label2.Location = Panel1.Location
                    ' Elapsed time is measured from start_time set by ReadyGo, in whole seconds.
                    Label2.Text = My.Resources.Res.S00008 & My.Resources.Res.S00003 & GetFormatFileSize(CurClass.total_size) & My.Resources.Res.S00010 & GetFormatTime(DateDiff(DateInterval.Second, start_time, Now()))
                    Timer1.Enabled = False
                    m_complete = True
                    If CurClass.mode = 0 Then  ''  0，下载文件  1，上传文件
                        ' Folder records use the folder paths, except that the upload branch pairs
                        ' folderLocalPath with remote_path.
                        m_OperationHistoryFrm.AddOperationRecord(My.Resources.Res.S00043, CurClass.folderRemotePath & " To " & CurClass.folderLocalPath, 0, My.Resources.Res.S00008, Nothing)
                    Else
                        m_OperationHistoryFrm.AddOperationRecord(My.Resources.Res.S00053, CurClass.folderLocalPath & " To " & CurClass.remote_path, 0, My.Resources.Res.S00008, Nothing)
                    End If
                Else
                    If CurClass.ErrNumber <> 0 Then
                        Label2.Text = My.Resources.Res.S00009 & "  " & My.Resources.Res.S00004 & Math.Round(CurClass.percent, 2) & "%" & My.Resources.Res.S00011 & "  " & CurClass.ErrDesc
                        ' These buttons are re-enabled only in the error branches, after
                        ' Pause_Click has disabled them.
                        Pause.Enabled = True
                        Delete.Enabled = True
                        Timer1.Enabled = False
                        m_complete = True
                        If CurClass.mode = 0 Then  ''  0，下载文件  1，上传文件
                            m_OperationHistoryFrm.AddOperationRecord(My.Resources.Res.S00043, CurClass.folderRemotePath & " To " & CurClass.folderLocalPath, CurClass.ErrNumber, CurClass.ErrDesc, Nothing)
                        Else
                            m_OperationHistoryFrm.AddOperationRecord(My.Resources.Res.S00053, CurClass.folderLocalPath & " To " & CurClass.remote_path, CurClass.ErrNumber, CurClass.ErrDesc, Nothing)
                        End If
                    End If
                End If
            Else
                ' Errors are tested before percent, so a file reporting both 100% and an error is
                ' recorded as a failure.
                If CurClass.ErrNumber <> 0 Then
                    Label2.Text = My.Resources.Res.S00009 & "  " & My.Resources.Res.S00004 & Math.Round(CurClass.percent, 2) & "%" & My.Resources.Res.S00011 & "  " & CurClass.ErrDesc
                    Pause.Enabled = True
                    Delete.Enabled = True
                    Timer1.Enabled = False
                    m_complete = True
                    If CurClass.mode = 0 Then  ''  0，下载文件  1，上传文件
                        m_OperationHistoryFrm.AddOperationRecord(My.Resources.Res.S00044, CurClass.remote_path & " To " & CurClass.local_path, CurClass.ErrNumber, CurClass.ErrDesc, Nothing)
                    Else
                        m_OperationHistoryFrm.AddOperationRecord(My.Resources.Res.S00054, CurClass.local_path & " To " & CurClass.remote_path, CurClass.ErrNumber, CurClass.ErrDesc, Nothing)
                    End If
                ElseIf CurClass.percent >= 100 Then
                    Label2.Location = Panel1.Location
                    Label2.Text = My.Resources.Res.S00008 & "  " & My.Resources.Res.S00003 & GetFormatFileSize(CurClass.total_size) & "  " & My.Resources.Res.S00010 & GetFormatTime(DateDiff(DateInterval.Second, start_time, Now()))
                    Timer1.Enabled = False
                    m_complete = True
                    If CurClass.mode = 0 Then  ''  0，下载文件  1，上传文件
                        m_OperationHistoryFrm.AddOperationRecord(My.Resources.Res.S00044, CurClass.remote_path & " To " & CurClass.local_path, 0, My.Resources.Res.S00008, Nothing)
                    Else
                        m_OperationHistoryFrm.AddOperationRecord(My.Resources.Res.S00054, CurClass.local_path & " To " & CurClass.remote_path, 0, My.Resources.Res.S00008, Nothing)
                    End If
                End If

            End If
        Catch ex As Exception
            ' Stopping the timer before the message box keeps the same exception from raising a
            ' new box on every tick.
            Timer1.Enabled = False
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Pause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Pause.Click
        Dim LoadMode As Integer
        Dim CurClass As ClESNfs.ClCLSS = m_NFS_Manager.GetLoadState(m_index)

        ' Same guard as the tick handler; without it, the Mode read below would fail on a missing
        ' state.
        If CurClass Is Nothing Then
            Timer1.Enabled = False
            Return
        End If

        LoadMode = Mode

        ' Mode 0 is download; the four branches pick the folder or single-file event. Folder
        ' events pass the completed child count, and file events pass this form.
        If 0 = LoadMode Then
            If CurClass.batch Then
                EventSource.DoDownloadPauseFolder(CurClass.folderLocalPath, CurClass.folderRemotePath, CurClass.childrenFileCompletedCount)
            Else
                EventSource.DoDownLoadPausedFile(CurClass.remote_path, CurClass.local_path, Me)
            End If
        Else
            If CurClass.batch Then
                EventSource.DoUploadPauseFolder(CurClass.folderLocalPath, CurClass.remote_path, CurClass.childrenFileCompletedCount)
            Else
                EventSource.DoUploadLoadPausedFile(CurClass.local_path, CurClass.remote_path, Me)
            End If
        End If
        ' Disabled after raising so the same pause is not sent twice, until a tick reports an
        ' error again.
        Pause.Enabled = False
        Delete.Enabled = False
    End Sub

    Private Sub Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Delete.Click
        If Timer1.Enabled Then

        End If
    End Sub

    ''' <summary>
    ''' Must be set before Pause is clicked, since Pause_Click calls through this reference.
    ''' </summary>
    Public Sub SetEventSource(ByVal EventSource1 As EventSrc)
        EventSource = EventSource1
    End Sub

    ''' <summary>
    ''' Must be set before a tick records a finish or error, since every outcome branch writes
    ''' through this reference.
    ''' </summary>
    Public Sub SetOperationRecord(ByVal OperationRecord1 As OperationRecord)
        m_OperationHistoryFrm = OperationRecord1
    End Sub
End Class
