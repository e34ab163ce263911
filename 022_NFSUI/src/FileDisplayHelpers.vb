''' <summary>
''' Shared helpers of the transfer panels: sizes and times as text, and the file icon lookup.
''' </summary>
Module FileDisplayHelpers

    Public Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    ''' <summary>
    ''' The file's icon comes from the Windows shell, which is not to be had here: no icon is
    ''' found (0), and the panel shows none.
    ''' </summary>
    Public Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As Integer
        Return 0
    End Function

    Public Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
        Return True
    End Function

    ''' <summary>Bytes as text in the largest unit that keeps the number at 1 or more, e.g. 1536 gives "1.50 KB".</summary>
    Public Function GetFormatFileSize(ByVal size As Double) As String
        Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim i As Integer = 0
        While Math.Abs(size) >= 1024 AndAlso i < units.Length - 1
            size /= 1024
            i += 1
        End While
        Return If(i = 0, CLng(size).ToString(), size.ToString("0.00")) & " " & units(i)
    End Function

    ''' <summary>Seconds as hh:mm:ss.</summary>
    Public Function GetFormatTime(ByVal seconds As Double) As String
        Return TimeSpan.FromSeconds(Math.Round(seconds)).ToString("hh\:mm\:ss")
    End Function

End Module
