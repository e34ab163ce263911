' Reads, writes and clears the Windows Forms clipboard by running each operation on a new
' single-threaded-apartment thread and blocking on Join until it finishes, so callers on any
' thread can use it. GetText and SetText pass the text through the shared m_sText field and hold
' m_oLock while the worker runs, so concurrent calls cannot overwrite each other's text. Clear
' does not take the lock.
Option Compare Text

Imports System
Imports System.Threading
Imports System.Windows.Forms 


Public Class CesClipBoard

    '剪贴板的操作
    ' https://stackoverflow.com/questions/12214783/unable-to-access-clipboard-from-within-thread-but-only-if-debugging
    ' https://stackoverflow.com/questions/899350/how-to-copy-the-text-to-clipboard-in-vb-net

    Private Shared m_sText As String = ""
    Private Shared ReadOnly m_oLock As New Object()

    ''' <summary>
    ''' 获取剪贴板上的文本
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GetText() As String

        SyncLock m_oLock
            ' Reset first so that a missing or unreadable clipboard returns an empty string, not
            ' the text of an earlier call.
            m_sText = ""
            Dim thread As New System.Threading.Thread(AddressOf GetText_)
            thread.SetApartmentState(System.Threading.ApartmentState.STA)
            thread.Start()
            thread.Join()
            thread = Nothing

            Return m_sText
        End SyncLock

    End Function

    Private Shared Sub GetText_()
        ' Failures reported as ExternalException are ignored, and GetText then returns an empty
        ' string.
        Try
            Dim oClip As IDataObject = Clipboard.GetDataObject()
            If oClip IsNot Nothing AndAlso oClip.GetDataPresent(DataFormats.Text) Then
                Dim oData As Object = oClip.GetData(DataFormats.Text)
                If oData IsNot Nothing Then m_sText = oData.ToString()
            End If
        Catch ex As System.Runtime.InteropServices.ExternalException
        End Try

    End Sub

    ''' <summary>
    ''' 将文本置入剪贴板
    ''' </summary>
    ''' <param name="data"></param>
    Friend Shared Sub SetText(ByVal data As String)
        ' Null or empty text returns without touching the clipboard, so this method cannot clear
        ' it; Clear does that.
        If String.IsNullOrEmpty(data) = True Then Exit Sub

        SyncLock m_oLock
            m_sText = data
            Dim thread As New System.Threading.Thread(AddressOf SetText_)
            thread.SetApartmentState(System.Threading.ApartmentState.STA)
            thread.Start()
            thread.Join()
            thread = Nothing
        End SyncLock

    End Sub

    Private Shared Sub SetText_()

        If String.IsNullOrEmpty(m_sText) = True Then Exit Sub
        Try
            Clipboard.SetText(m_sText)
        Catch ex As System.Runtime.InteropServices.ExternalException
        End Try

    End Sub

    ''' <summary>
    ''' 清除剪贴板上的内容
    ''' </summary>
    Friend Shared Sub Clear()
        Dim thread As New System.Threading.Thread(AddressOf Clipboard.Clear)
        thread.SetApartmentState(System.Threading.ApartmentState.STA)
        thread.Start()
        thread.Join()
        thread = Nothing
    End Sub

End Class
