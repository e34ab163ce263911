' Previews a picture in a window, taking it either from a file path or from a picture number that
' g_oEMnew resolves to a local file. Bitmaps loaded by number are cached in a dictionary keyed by
' that number, so a repeated number reuses its bitmap without fetching it again. Closing the form
' disposes every cached bitmap. AdjustPic fits the picture box to the form on each resize and
' before an image loaded by ShowPic or ShowLocalPic is shown. Option Compare Text makes the file's
' = string comparisons case-insensitive.
Option Compare Text
Imports ESBasic
Public Class frmPub_ImagePreview

    Private m_arrImagePreview As New Dictionary(Of String, Bitmap)
    Private Sub frmPub_ImagePreview_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ''图片大小调节
        AdjustPic()
    End Sub

    Private Sub frmPub_ImagePreview_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        DisposeImage()
    End Sub
    ''' <summary>
    ''' Disposes each cached bitmap, then drops the dictionary itself.
    ''' </summary>
    Private Sub DisposeImage()
        Dim oPic As System.Drawing.Bitmap
        For Each key As String In m_arrImagePreview.Keys
            oPic = m_arrImagePreview.Item(key)
            oPic.Dispose()
            oPic = Nothing
        Next
        m_arrImagePreview = Nothing
    End Sub
    Public Sub ShowFile(ByVal path As String)
        Dim oPic As Image = Nothing
        ' A missing or non-image path leaves oPic as Nothing, which clears the box.
        If IO.File.Exists(path) = True AndAlso PubFunc.FileIsImage(path) Then
            ' Image.FromStream needs its stream for the life of the image, so a new Bitmap copy is
            ' made before both Using blocks close the stream.
            Using oFs As New System.IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Delete)
                Using oTmp As Image = Image.FromStream(oFs)
                    oPic = New Bitmap(oTmp)
                End Using
            End Using
        End If
        picMain.Image = oPic
    End Sub
    Public Sub ShowPic(ByVal picNo As String, ByVal style As CESEnum_PicOrLink)
        Try
            If picNo = "" Then
                picMain.Image = Nothing
                Exit Sub
            End If

            Dim deskPath As String = ""
            Dim oPic As System.Drawing.Bitmap

            ' A cached number skips the fetch and file copy below.
            If m_arrImagePreview.ContainsKey(picNo) Then
                oPic = m_arrImagePreview.Item(picNo)
            Else
                deskPath = g_oEMnew.picToLocal(picNo, style)
                ' A non-zero error number, an empty path or a link target that is not an image
                ' each clear the box without showing an error.
                If g_oEMnew.ErrNumber <> 0 Then
                    picMain.Image = Nothing
                    Exit Sub
                End If
                If deskPath = "" Then
                    picMain.Image = Nothing
                    Exit Sub
                End If
                If style = CESEnum_PicOrLink.ELink AndAlso Not PubFunc.FileIsImage(deskPath) Then
                    picMain.Image = Nothing
                    Exit Sub
                End If

                ' The copy's name puts ".Bmp" before the extension returned by GetFileExtend, or
                ' appends ".Bmp" when there is none.
                Dim extend As String = PubFunc.GetFileExtend(deskPath)
                Dim newPath As String
                If extend = "" Then
                    newPath = deskPath & ".Bmp"
                Else
                    newPath = deskPath.Replace(extend, "") & ".Bmp" & extend
                End If

                FileCopy(deskPath, newPath)
                ' A Bitmap built from a path keeps that file locked until it is disposed, so the
                ' copy stays locked while cached and is released when the form closes.
                oPic = New Bitmap(newPath)
                m_arrImagePreview.Add(picNo, oPic)
            End If

            AdjustPic()
            picMain.Image = oPic
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    Public Sub ShowLocalPic(ByVal path As String)
        Try
            Dim oPic As Image
            ' If the file cannot be read as an image, the form is hidden instead of reporting an
            ' error.
            Using File As System.IO.FileStream = System.IO.File.Open(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Try
                    Using oTmp As Image = Image.FromStream(File)
                        oPic = New Bitmap(oTmp)
                    End Using
                Catch
                    Me.Hide()
                    Return
                End Try
                File.Close()
            End Using
            AdjustPic()
            picMain.Image = oPic
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    Public Sub InitFrom()
        Me.TopMost = True
        Me.Show()
        Dim nw As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
        Dim nH As String = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
        ' Puts the form in the bottom-right corner of the primary screen; a 1920x1080 screen and a
        ' 400x300 form give a location of (1520, 780).
        Me.Location = New Point(nw - Me.Width, nH - Me.Height)
    End Sub
    Private Sub AdjustPic()
        picMain.Top = 0
        picMain.Left = 0
        ' The box fills the form less 20 pixels of width and 40 of height, so a 400x300 form gives
        ' a 380x260 box.
        picMain.Width = Me.Width - 20
        picMain.Height = Me.Height - 40
    End Sub
    Public Sub CloseFrom()
        Me.Close()
    End Sub
End Class
