''' <summary>
''' Relays pause requests for transfers to whichever object handles its events. Each public Do...
''' method only raises the matching event and passes its arguments through unchanged, so
''' FileLoadPromptFrm's Pause button can report a pause without knowing who resumes it. Single-file
''' events carry the prompt form itself, while folder events carry the count of child files already
''' finished.
''' </summary>
Public Class EventSrc

    Public Event DoDownLoadPausedFileTask(ByVal sourcePath As String, ByVal targetPath As String, ByVal loadTask As FileLoadPromptFrm)
    Public Event DoUpLoadPausedFileTask(ByVal sourcePath As String, ByVal targetPath As String, ByVal loadTask As FileLoadPromptFrm)
    Public Event DoUpLoadPausedFolderTask(ByVal sourcePath As String, ByVal targetPath As String, ByVal finishedFile As Integer)
    Public Event DoDownloadPausedFolderTask(ByVal sourcePath As String, ByVal targetPath As String, ByVal finishedFile As Integer)

    Public Sub DoUploadLoadPausedFile(ByVal sourcePath As String, ByVal targetPath As String, ByVal loadTask As FileLoadPromptFrm)
        RaiseEvent DoUpLoadPausedFileTask(sourcePath, targetPath, loadTask)
    End Sub

    Public Sub DoDownLoadPausedFile(ByVal sourcePath As String, ByVal targetPath As String, ByVal loadTask As FileLoadPromptFrm)
        RaiseEvent DoDownLoadPausedFileTask(sourcePath, targetPath, loadTask)
    End Sub

    Public Sub DoUploadPauseFolder(ByVal sourcePath As String, ByVal targetPath As String, ByVal finishedFile As Integer)
        RaiseEvent DoUpLoadPausedFolderTask(sourcePath, targetPath, finishedFile)
    End Sub

    Public Sub DoDownloadPauseFolder(ByVal sourcePath As String, ByVal targetPath As String, ByVal finishedFile As Integer)
        RaiseEvent DoDownloadPausedFolderTask(sourcePath, targetPath, finishedFile)
    End Sub
End Class
